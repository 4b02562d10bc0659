' A WPF user control that offers canned responses for the current chatting visitor in two views: a
' tree with a global branch and a personal branch, and a flat list filtered by keywords taken from
' the chat. The constructor makes the control its own data context and hosts two search inputs.
' Setup must run before Update, because it creates the list collections and sorts the response
' view by SortOrder, highest first. Update rebuilds the keyword and response lists from the
' visitor's search terms, while FillTree and AddChildren rebuild the tree and use each response's
' NodeAdded flag to skip responses already placed. Picking an item in either view passes the
' response to the main window, and holding LeftCtrl asks for a signature.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WhosOnClientCore


Public Class CannedResponsesControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers assign this before Update. Its CannedSearchText list drives both the list filter and
    ''' the text shown in the list's search box.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor
    Private ListViewResponses As colCannedListView
    Private ListViewKeywords As colKeywordsListView
    ''' <summary>
    ''' Backing field for TreeVisible. It decides which of the two docks is shown.
    ''' </summary>
    Private blnTreeVisible As Boolean
    ''' <summary>
    ''' The default view of the responses list, kept so the sort added in Setup shapes what the
    ''' ListBox displays.
    ''' </summary>
    Private View As CollectionView
    ''' <summary>
    ''' Both search inputs are declared WithEvents so the SearchRequested handlers below receive
    ''' their input. Only SearchList has the all/any toggle enabled.
    ''' </summary>
    Private WithEvents SearchTree As New SearchInputControl
    Private WithEvents SearchList As New SearchInputControl
    ''' <summary>
    ''' Copied from SearchList.AllEnabled and passed to ListViewResponses.Update. Its effect on
    ''' matching is decided inside colCannedListView.
    ''' </summary>
    Private blnKeywordsAll As Boolean
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me

        ' Looks up a localized tooltip with an English fallback. The list search box reuses the
        ' same text.
        SearchTree.ToolTipText = Globals.TextString("lblTipSearchCanned", "Search Canned Responses", "", "", "")
        SearchList.ToolTipText = SearchTree.ToolTipText
        SearchList.AllAnyButtonEnabled = True

        ' The search inputs are built in code, so they are placed into content hosts declared in
        ' the XAML.
        ContentSearchTree.Content = SearchTree
        ContentSearchList.Content = SearchList

    End Sub

    ''' <summary>
    ''' Creates fresh keyword and response collections and binds them. Update and
    ''' RecentLabelVisibility rely on these collections, so Setup has to run first.
    ''' </summary>
    Public Sub Setup()
        ' On Error Resume Next

        ListViewResponses = New colCannedListView
        ListViewKeywords = New colKeywordsListView

        ListBoxKeywords.ItemsSource = ListViewKeywords
        ListBoxResponses.ItemsSource = ListViewResponses

        ' GetDefaultView returns the view that WPF uses for this ListBox. The sort added to it
        ' reorders the display without reordering the collection itself.
        View = CollectionViewSource.GetDefaultView(ListBoxResponses.ItemsSource)
        Dim Sort As New SortDescription("SortOrder", ListSortDirection.Descending)
        View.SortDescriptions.Add(Sort)

    End Sub

    ''' <summary>
    ''' Refreshes the search box text, then rebuilds both lists from the chat. Any exception is
    ''' reported through Globals.SystemError rather than thrown.
    ''' </summary>
    Public Sub Update()
        Try

            FillSearch()

            ' The lists are only rebuilt when the chat has at least one line, because the script
            ' check below reads the last line.
            If ThisChattingVisitor.Chat IsNot Nothing AndAlso (ThisChattingVisitor.Chat.ChatLines IsNot Nothing AndAlso ThisChattingVisitor.Chat.ChatLines.Count > 0) Then

                Dim LastText = ThisChattingVisitor.Chat.ChatLines.LastOrDefault.Text
                ' A single character above code point 591 in the last line switches to the
                ' non-Latin keyword source. For example, "é" (233) keeps the Latin path, while
                ' Cyrillic "д" (1076) switches it.
                If LastText.Any(Function(c As Char) As Boolean
                                    Return Convert.ToInt32(c) > 591
                                End Function) Then
                    ListViewKeywords.Update(ThisChattingVisitor.Chat.NonLatinKeyWords(Globals.CannedResponses))
                Else
                    ListViewKeywords.Update(ThisChattingVisitor.Chat.KeyWords)
                End If
                ' The response list is rebuilt after the keywords, using the visitor's search
                ' terms and the current all/any flag.
                ListViewResponses.Update(ThisChattingVisitor, blnKeywordsAll)

                ' The label's visibility depends on the search terms and on the response count, so
                ' the binding is notified after the list changes.
                FirePropertyChanged("RecentLabelVisibility")

            End If

        Catch ex As Exception
            Globals.SystemError("CannedResponseControl.Update", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the new-response dialog, pre-filled with the selected tree response (which may be
    ''' Nothing), the latest visitor line, and operator text.
    ''' </summary>
    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        Try
            Dim VisitorText = ""
            Dim OpText = ""

            Dim TreeItem = TryCast(TreeCanned.SelectedItem, TreeViewItem)
            Dim SelectedResponse As clsCannedResponse = Nothing
            If TreeItem IsNot Nothing Then
                SelectedResponse = TryCast(TreeItem.Tag, clsCannedResponse)
            End If

            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Chat IsNot Nothing Then
                If ThisChattingVisitor.Chat.CurrentOperatorTypedText.Length > 0 Then
                    OpText = ThisChattingVisitor.Chat.CurrentOperatorTypedText
                    ' If the typed text exactly equals the selected response's text, it is
                    ' discarded. That lets the fallback below use the last operator line instead.
                    If SelectedResponse IsNot Nothing AndAlso OpText = SelectedResponse.Response Then
                        OpText = ""
                    End If
                End If

                Dim LastOperatorText = ""

                ' Because every line overwrites the variables, the loop leaves VisitorText holding
                ' the last visitor line and LastOperatorText holding the last operator line, both
                ' in local-language form.
                For Each ChatLine In ThisChattingVisitor.Chat.ChatLines
                    If Not ChatLine.IsOperator Then
                        VisitorText = ChatLine.LocalLanguageText
                    Else
                        LastOperatorText = ChatLine.LocalLanguageText
                    End If
                Next

                If OpText.Length = 0 Then
                    OpText = LastOperatorText
                End If

            End If

            ' The dialog is owned by the main window and shown modally, so this handler waits
            ' until it closes.
            Dim CannedResponseNew As New CannedResponseNew() With {.ThisChattingVisitor = ThisChattingVisitor, .Owner = Application.Current.MainWindow}
            CannedResponseNew.UpdateWithText(SelectedResponse, VisitorText, OpText)
            CannedResponseNew.ShowDialog()

        Catch ex As Exception
            Globals.SystemError("ChatLineControl.btnMark", "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the lists first and then the tree, whether or not the tree is currently visible.
    ''' </summary>
    Public Sub Refresh()
        Update()
        FillTree()
    End Sub

    ''' <summary>
    ''' Setting True refills the tree so it is current when shown. Setting False leaves the existing
    ''' items in place. Both dock visibilities derive from this one field, so both are notified.
    ''' </summary>
    Public Property TreeVisible As Boolean
        Get
            Return blnTreeVisible
        End Get
        Set(value As Boolean)
            blnTreeVisible = value
            If blnTreeVisible Then
                FillTree()
            End If
            FirePropertyChanged("DockTreeVisibility")
            FirePropertyChanged("DockListVisibility")
            FirePropertyChanged("TreeVisible")
        End Set
    End Property

    Public ReadOnly Property DockTreeVisibility As Visibility
        Get
            If blnTreeVisible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property DockListVisibility As Visibility
        Get
            If Not blnTreeVisible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the localized word for "All" when text strings are loaded, and the literal "All"
    ''' otherwise. The same trailing glyph is appended in both cases.
    ''' </summary>
    Public ReadOnly Property AllButtonText As String
        Get
            If Globals.DefaultTextStrings IsNot Nothing Then
                Return Globals.DefaultTextStrings.All & " " & ChrW(Convert.ToInt32("f03a", 16))
            Else
                Return "All" & " " & ChrW(Convert.ToInt32("f03a", 16))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shown only when the connected user has the right to edit global canned responses.
    ''' </summary>
    Public ReadOnly Property AddVisibility As Visibility
        Get
            If Globals.MyConnectedUser.Rights.CanEditGlobalCannedResponses Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property


    ''' <summary>
    ''' Collapsed while any search terms are active. Visible only when there are no terms and the
    ''' list holds at least one response. Any exception also collapses it.
    ''' </summary>
    Public ReadOnly Property RecentLabelVisibility As Visibility
        Get
            Try
                If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.CannedSearchText IsNot Nothing AndAlso ThisChattingVisitor.CannedSearchText.Count > 0 Then
                    Return Visibility.Collapsed
                ElseIf ListViewResponses IsNot Nothing AndAlso ListViewResponses.Count > 0 Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Catch ex As Exception
                Return Visibility.Collapsed
            End Try

        End Get
    End Property

    Public ReadOnly Property CornerRadius As Integer
        Get
            Return Globals.MyTheme.CornerRadius
        End Get
    End Property

    ''' <summary>
    ''' Clears the tree and rebuilds it. If CannedResponses is Nothing, the tree stays empty. If the
    ''' responses have not yet arrived, a single placeholder item is shown. Global responses must
    ''' pass ContainsChildrenContains(SearchText) and must not be the root. Personal responses skip
    ''' the search filter entirely.
    ''' </summary>
    Private Sub FillTree(Optional SearchText As String = "")
        Try

            Dim MainBranch As New TreeViewItem
            Dim Tree1 As New TreeViewItem
            Dim CannedResponse As clsCannedResponse
            Dim TreeLeaf As TreeViewItem
            Dim MyBranch As New TreeViewItem

            TreeCanned.Items.Clear()
            If Globals.CannedResponses Is Nothing Then Exit Sub

            If Not Globals.CannedResponses.Received Then
                Tree1 = New TreeViewItem
                Tree1.Header = "Waiting to receive"
                TreeCanned.Items.Add(Tree1)
                Exit Sub
            End If


            Globals.CannedResponses.ClearTree()
            If Globals.CannedResponses.Root Is Nothing Then
                ' When there is no root response, the branch header falls back to the default
                ' localized title. The personal branch below follows the same rule.
                MainBranch.Header = Globals.DefaultTextStrings.CannedResponses
            Else
                MainBranch.Header = Globals.CannedResponses.Root.Subject
            End If

            TreeCanned.Items.Add(MainBranch)

            If Globals.CannedResponses.MyRoot Is Nothing Then
                MyBranch.Header = Globals.DefaultTextStrings.CannedResponsesMy
                MyBranch.IsExpanded = True
                TreeCanned.Items.Add(MyBranch)
            Else
                MyBranch.Header = Globals.CannedResponses.MyRoot.Subject
                MyBranch.IsExpanded = True
                TreeCanned.Items.Add(MyBranch)
            End If

            For i = 0 To Globals.CannedResponses.Responses.Count - 1
                CannedResponse = Globals.CannedResponses.Responses(i)
                If Not CannedResponse.IsMyCanned Then
                    If CannedResponse.ContainsChildrenContains(SearchText) Then
                        If Not CannedResponse.NodeAdded And Not CannedResponse.IsRoot Then
                            ' A parent response is added together with its matching descendants
                            ' through AddChildren. A childless response becomes a leaf directly.
                            If CannedResponse.HasChildren Then
                                AddChildren(MainBranch, CannedResponse, SearchText, True)
                            Else
                                ' A leaf with empty subject and response text gets no tree item,
                                ' but it is still flagged as added.
                                If CannedResponse.SubjectOrResponse.Length > 0 Then
                                    TreeLeaf = New TreeViewItem
                                    TreeLeaf.Tag = CannedResponse
                                    TreeLeaf.Header = CannedResponse.SubjectOrResponse & IIf(CannedResponse.HasAttachments, " 📎", "").ToString
                                    TreeLeaf.ToolTip = CannedResponse.ResponseOrSubject
                                    MainBranch.Items.Add(TreeLeaf)
                                End If
                                CannedResponse.NodeAdded = True
                            End If
                        End If
                    End If
                Else
                    ' The response with ID "9999" gets no item in the personal branch, yet it is
                    ' flagged as added like every other response.
                    If CannedResponse.ID <> "9999" Then
                        TreeLeaf = New TreeViewItem
                        TreeLeaf.Tag = CannedResponse
                        TreeLeaf.Header = CannedResponse.SubjectOrResponse & IIf(CannedResponse.HasAttachments, " 📎", "").ToString
                        TreeLeaf.ToolTip = CannedResponse.ResponseOrSubject
                        MyBranch.Items.Add(TreeLeaf)
                    End If
                    CannedResponse.NodeAdded = True
                End If

            Next


            MainBranch.IsExpanded = True
        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.FillTree", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds ThisResponse as a node under Node, then its matching children: childless children
    ''' become leaves, and parents recurse with the new node as their parent. Only the top-level
    ''' call restores the new node's own expanded state from IsTreeExpanded.
    ''' </summary>
    Private Sub AddChildren(Node As TreeViewItem, ThisResponse As clsCannedResponse, SearchText As String, Optional TopLevel As Boolean = False)
        Try

            ' Guards against placing one response twice, for example when it is reached both from
            ' the main loop and as another response's child.
            If ThisResponse.NodeAdded Then Exit Sub

            Dim TreeLeaf As TreeViewItem
            TreeLeaf = New TreeViewItem
            TreeLeaf.Tag = ThisResponse
            TreeLeaf.Header = ThisResponse.SubjectOrResponse & IIf(ThisResponse.HasAttachments, " 📎", "").ToString
            TreeLeaf.ToolTip = ThisResponse.ResponseOrSubject

            ThisResponse.NodeAdded = True
            Node.Items.Add(TreeLeaf)

            ' Only the two untagged branch items created by FillTree have no Tag. A branch's
            ' expansion is therefore taken from the top-level response placed under it.
            If Node.Tag Is Nothing Then
                Node.IsExpanded = ThisResponse.IsTreeExpanded
            End If

            If ThisResponse.HasChildren Then
                For i = 0 To ThisResponse.Children.Count - 1
                    Dim Canned = ThisResponse.Children.Item(i)

                    If Canned.ContainsChildrenContains(SearchText) Then
                        If Not Canned.NodeAdded Then
                            If Canned.HasChildren Then
                                AddChildren(TreeLeaf, Canned, SearchText)
                            Else
                                If Canned.SubjectOrResponse.Length > 0 Then
                                    Dim SubLeaf As New TreeViewItem
                                    SubLeaf.Tag = Canned
                                    SubLeaf.Header = Canned.SubjectOrResponse & IIf(Canned.HasAttachments, " 📎", "").ToString
                                    SubLeaf.ToolTip = Canned.ResponseOrSubject
                                    TreeLeaf.Items.Add(SubLeaf)
                                End If
                                Canned.NodeAdded = True
                            End If
                        End If
                    End If
                Next
                If TopLevel Then
                    TreeLeaf.IsExpanded = ThisResponse.IsTreeExpanded
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.AddChilren", "")
        End Try
    End Sub
    ''' <summary>
    ''' Raises PropertyChanged for the bindings. Any exception thrown by a handler is ignored.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marks the visitor's canned panel as closed, then passes the visitor to the main window's
    ''' ChatKeywordClicked.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ThisChattingVisitor.CannedResponsesOpen = False
            End If
            If Globals.ApplicationMainWindow IsNot Nothing Then
                Globals.ApplicationMainWindow.ChatKeywordClicked(ThisChattingVisitor)
            End If

        Catch ex As Exception
            Globals.SystemError("CannedReponsesControl.btnClose", "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the full response by ID in the global collection and sends it to the main window.
    ''' Holding LeftCtrl requests a signature. Clicking the item that is already selected raises no
    ''' SelectionChanged event.
    ''' </summary>
    Private Sub ListBoxResponses_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBoxResponses.SelectionChanged
        Try


            If ListBoxResponses.SelectedItem IsNot Nothing Then
                Dim ResponseItem = TryCast(ListBoxResponses.SelectedItem, clsCannedResponseListView)
                If ResponseItem IsNot Nothing AndAlso Globals.ApplicationMainWindow IsNot Nothing Then

                    Dim addSignature As Boolean = False
                    If System.Windows.Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Then
                        addSignature = True
                    End If

                    Globals.ApplicationMainWindow.CannedResponseClicked(Globals.CannedResponses.ResponseFromID(ResponseItem.ID), addSignature)
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.SelectionChanged", "")
        End Try

    End Sub

    Private Sub ListBoxKeywords_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBoxKeywords.SelectionChanged
        Try
            If ListBoxKeywords.SelectedItem IsNot Nothing Then
                Dim SelectedKeyword = TryCast(ListBoxKeywords.SelectedItem, clsKeywordListView)
                If SelectedKeyword IsNot Nothing Then
                    ' Toggles the trimmed, lower-cased keyword in the visitor's search terms. For
                    ' example, clicking "Refund" adds "refund", and clicking it again removes it.
                    ' Update then re-filters the list and refreshes the search box.
                    Dim Text = SelectedKeyword.Keyword.ToLower.Trim

                    If ThisChattingVisitor.CannedSearchText.Contains(Text) Then
                        ThisChattingVisitor.CannedSearchText.Remove(Text)
                    Else
                        ThisChattingVisitor.CannedSearchText.Add(Text)
                    End If

                    Update()
                End If
            End If

        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.ListboxKeywords", "")
        End Try
    End Sub

    Private Sub TreeCanned_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeCanned.SelectedItemChanged
        Try
            If TreeCanned.SelectedItem IsNot Nothing Then
                Dim TreeViewItem = TryCast(TreeCanned.SelectedItem, TreeViewItem)
                If TreeViewItem IsNot Nothing Then
                    Dim ThisResponse = TryCast(TreeViewItem.Tag, clsCannedResponse)
                    If ThisResponse IsNot Nothing AndAlso Globals.ApplicationMainWindow IsNot Nothing Then

                        Dim addSignature As Boolean = False
                        If System.Windows.Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Then
                            addSignature = True
                        End If

                        Globals.ApplicationMainWindow.CannedResponseClicked(ThisResponse, addSignature)
                    End If
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.TreeCanned_SelectedItemChanged", "")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the expanded state on the response, so the next FillTree or AddChildren pass can
    ''' restore it.
    ''' </summary>
    Private Sub TreeCanned_Expanded(sender As Object, e As RoutedEventArgs)
        Try
            Dim Node = TryCast(e.OriginalSource, TreeViewItem)
            If Node IsNot Nothing Then
                Dim ThisResponse = TryCast(Node.Tag, clsCannedResponse)
                If ThisResponse IsNot Nothing Then
                    ThisResponse.IsTreeExpanded = True
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the handler above by recording the collapsed state on the response.
    ''' </summary>
    Private Sub TreeCanned_Collapsed(sender As Object, e As RoutedEventArgs)
        Try
            Dim Node = TryCast(e.OriginalSource, TreeViewItem)
            If Node IsNot Nothing Then
                Dim ThisResponse = TryCast(Node.Tag, clsCannedResponse)
                If ThisResponse IsNot Nothing Then
                    ThisResponse.IsTreeExpanded = False
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tree filtered by the typed text. Empty text shows all responses.
    ''' </summary>
    Private Sub SearchTree_SearchRequested(Text As String) Handles SearchTree.SearchRequested
        FillTree(Text)
    End Sub


    ''' <summary>
    ''' Empty text clears the visitor's search terms. Otherwise the text is split on commas and
    ''' spaces into new terms, for example "price,delivery" becomes ["price", "delivery"]. Update
    ''' then re-filters the list with those terms.
    ''' </summary>
    Private Sub SearchList_SearchRequested(Text As String) Handles SearchList.SearchRequested
        Try
            If Text.Length = 0 Then
                ThisChattingVisitor.CannedSearchText.Clear()
                Update()
            Else
                ThisChattingVisitor.CannedSearchText = Text.Split({","c, " "c}).ToList
                Update()
            End If
        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.DoSearch", "")
        End Try

    End Sub

    ''' <summary>
    ''' Records the all/any choice and re-filters the list with it.
    ''' </summary>
    Private Sub SearchList_AllAnyChanged() Handles SearchList.AllAnyChanged
        blnKeywordsAll = SearchList.AllEnabled
        Update()
    End Sub

    ''' <summary>
    ''' Writes the visitor's search terms back into the list search box, trimmed, joined with ", "
    ''' and skipping Nothing entries. For example, ["refund", " late"] becomes "refund, late".
    ''' Clears the box when there is no visitor.
    ''' </summary>
    Private Sub FillSearch()
        Try

            If ThisChattingVisitor Is Nothing Then
                SearchList.SearchText = ""
                Exit Sub
            End If

            Dim ForDisplay = ""

            If ThisChattingVisitor.CannedSearchText IsNot Nothing Then
                For Each Keywords In ThisChattingVisitor.CannedSearchText
                    If Keywords IsNot Nothing Then
                        If ForDisplay.Length > 0 Then
                            ForDisplay = ForDisplay & ", "
                        End If
                        ForDisplay = ForDisplay & Keywords.Trim
                    End If

                Next
            End If

            If ForDisplay.Length > 0 Then
                SearchList.SearchText = ForDisplay
            Else
                SearchList.SearchText = ""
            End If

        Catch ex As Exception
            Globals.SystemError("CannedResponsesControl.FillSearch", "")
        End Try
    End Sub
End Class
