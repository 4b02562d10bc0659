' Shows the agent's missed chats as either a card list or a FlexGrid, both fed by one grouped,
' sorted and filtered CollectionView. Update creates the wrapper collection and view on its first
' call, syncs them from WhosOn.MissedChats and starts or stops a one-second timer depending on
' whether callbacks are waiting. Each timer tick raises popups for callbacks not yet notified.
' Selecting a row in either view goes through SelectMissedChat, which shows the previous chat in
' the embedded PreviousChatControl or asks WhosOn to fetch it. WhosOn must be assigned before
' Update, selection or the timer run, because those paths dereference it.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports WhosOnClientCore
Imports WhosOnClientCore.clsEventNotification

Public Class MissedChatsControl
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Raised only for ListTitle and PreviousChatVisibility, so bindings against DataContext = Me
    ''' pick up the title and panel changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Created on the first Update and Nothing until then; most members check it before use.
    ''' </summary>
    Public MissedChatsView As colMissedChatsListView
    Public WhosOn As clsServer
    Public PreviousChatVisible As Boolean
    Public SelectedMissedChat As clsChatMissed
    ''' <summary>
    ''' Default view over MissedChatsView, bound to whichever of the list or grid is active; it
    ''' holds the grouping, sorting and search filter, and Refresh reapplies them.
    ''' </summary>
    Private View As CollectionView
    Private ReadOnly PreviousChatView As New PreviousChatControl
    ''' <summary>
    ''' Starts empty so MissedChatContains accepts every row until a search is entered.
    ''' </summary>
    Private SearchText As String = ""
    Private PreviousChatChattingVisitor As WhosOnClientCore.clsChattingVisitor
    Private ReadOnly WaitingTimer As DispatcherTimer
    ''' <summary>
    ''' True shows the FlexGrid tab, false shows the card list.
    ''' </summary>
    Private blnGridView As Boolean
    ''' <summary>
    ''' Set on the first Update that has data, so the large-list switch to grid mode happens once.
    ''' </summary>
    Private blnLoaded As Boolean
    Private WithEvents ChatSearch As New SearchInputControl()
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        DataContext = Me
        ChatSearch.ToolTipText = TextString("lblTipSearchMissed", "Search Missed Chats")
        ContentSearch.Content = ChatSearch
        ContentPreviousChat.Content = PreviousChatView

        ' WaitingTimer is ReadOnly with no initializer, so it is still Nothing here and this
        ' branch always runs; the timer is left stopped until StartStopWaitingTimer finds
        ' callbacks waiting.
        If WaitingTimer Is Nothing Then
            WaitingTimer = New DispatcherTimer()
            AddHandler WaitingTimer.Tick, AddressOf WaitingTimer_Tick
            WaitingTimer.Interval = TimeSpan.FromMilliseconds(1000)
            WaitingTimer.Stop()
        End If

        ' The grid gets no row headers; users may drag and resize columns but not rows.
        With FlexGridMissedChats
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()
            .AllowDragging = C1.WPF.FlexGrid.AllowDragging.Columns
            .AllowResizing = C1.WPF.FlexGrid.AllowResizing.Columns
            .ColumnHeaders.Rows(0).Height = 28
            .CellFactory = New clsFlexGridCellFactory()
            .GroupHeaderConverter = New clsFlexGridGroupHeaderConverter()
        End With
    End Sub

    ''' <summary>
    ''' Runs on the dispatcher thread once a second while enabled; all exceptions, including a
    ''' Nothing WhosOn, are swallowed so a failed poll never reaches the dispatcher.
    ''' </summary>
    Public Sub WaitingTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If WhosOn.MissedChats IsNot Nothing Then
                If WhosOn.MissedChats.AnyCallBacksReady Then
                    CheckNotifications()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each pass takes the first callback not yet notified and sets NotificationSent before
    ''' fetching again, which moves the loop forward; without that flag it would return the same
    ''' chat every time.
    ''' </summary>
    Private Sub CheckNotifications()
        Try
            Dim ThisMissedChat As clsChatMissed = WhosOn.MissedChats.FirstCallbackNotNotified
            Dim MissedCount As Integer
            If ThisMissedChat IsNot Nothing Then
                Do
                    ' The loop ends once nine chats have been handled, leaving the rest for later
                    ' ticks; with 12 pending, one tick shows 9 and the next shows 3.
                    MissedCount += 1
                    ThisMissedChat.NotificationSent = True
                    ShowMissedChatNotification(ThisMissedChat)
                    MissedChatsView.UpdateSingle(WhosOn.MissedChats, ThisMissedChat)
                    ThisMissedChat = WhosOn.MissedChats.FirstCallbackNotNotified
                Loop Until ThisMissedChat Is Nothing Or MissedCount > 8
            End If
            ' The view is refreshed once after the whole batch, not once per chat.
            If MissedCount > 0 Then
                If View IsNot Nothing Then View.Refresh()
            End If
        Catch ex As Exception
            SystemError("MissedChatsControl.CheckNotifications")
        End Try
    End Sub

    Private Sub ShowMissedChatNotification(ByVal ThisMissedChat As clsChatMissed)
        Try
            ' The second value is the site name plus the department in parentheses when it is
            ' non-empty, for example "Shop (Sales)", or just "Shop" when there is no department;
            ' IIf returns Object, hence the ToString.
            Dim strMessage As String = TextString("txtPopupMissedCallBackMessage", "Missed chat with %VALUE% On %VALUE2%", ThisMissedChat.VisitorName, ThisMissedChat.Site.SiteName & IIf(ThisMissedChat.Department.Length > 0, " (" & ThisMissedChat.Department & ")", "").ToString)
            If ThisMissedChat.MessageDigest.Length > 0 Then
                strMessage &= vbNewLine & ThisMissedChat.MessageDigest
            End If
            ' When the popup limit has been reached nothing is shown, but the caller has already
            ' set NotificationSent, so this chat is not offered again.
            If Globals.NotificationsActive < Globals.NotificationsMax Then
                Dim PopupMessage As New Notification(Globals.ApplicationMainWindow, Globals.ApplicationMainWindow.WindowPosition) With {
            .Heading = TextString("txtCallBack", "Call Back"),
            .Message = strMessage,
            .ActionID = "MISSED:" & ThisMissedChat.ChatUID,
            .PopupType = ePopupType.MissedChatCallBack
        }
                PopupMessage.Show()
            End If
        Catch ex As Exception
            Globals.SystemError("MissedChatsControl.ShowMissedChatNotification")
        End Try
    End Sub

    ''' <summary>
    ''' Called from Update; the timer runs only while AnyCallBacksWaiting is true, and the title is
    ''' re-raised because the counts may have changed.
    ''' </summary>
    Private Sub StartStopWaitingTimer()
        Try
            If View IsNot Nothing Then View.Refresh()
            If WaitingTimer IsNot Nothing Then
                If WhosOn.MissedChats.AnyCallBacksWaiting Then
                    If Not WaitingTimer.IsEnabled Then
                        WaitingTimer.Start()
                    End If
                Else
                    If WaitingTimer.IsEnabled Then
                        WaitingTimer.Stop()
                    End If
                End If
            End If
            FirePropertyChanged("ListTitle")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' With 5 missed and 5 callbacks this gives "CallBacks: 5"; with 5 and 0 it gives
    ''' "PendingMissedChats: 5"; with 5 and 2 it gives "PendingMissedChats: 5 (CallBacks: 2)"; with
    ''' no view or zero of both it gives NoMissedChats (the DefaultTextStrings values stand in for
    ''' these names).
    ''' </summary>
    Public ReadOnly Property ListTitle As String
        Get
            Dim MissedTotal As Integer
            Dim CallBackTotal As Integer
            If MissedChatsView IsNot Nothing Then
                MissedTotal = MissedChatsView.Count
                CallBackTotal = MissedChatsView.CountCallbacks
            End If
            If MissedTotal > 0 Or CallBackTotal > 0 Then
                If CallBackTotal = MissedTotal Then
                    Return DefaultTextStrings.CallBacks & ": " & CallBackTotal.ToString()
                Else
                    If CallBackTotal = 0 Then
                        Return DefaultTextStrings.PendingMissedChats & ": " & MissedTotal.ToString
                    Else
                        Return DefaultTextStrings.PendingMissedChats & ": " & MissedTotal.ToString & " " & "(" & DefaultTextStrings.CallBacks & ": " & CallBackTotal.ToString & ")"
                    End If
                End If
            Else
                Return DefaultTextStrings.NoMissedChats
            End If
        End Get
    End Property

    Public ReadOnly Property ListViewWidth As Integer
        Get
            Return Globals.ListViewDefaultWidth
        End Get
    End Property
    Public ReadOnly Property SearchVisibility() As Visibility
        Get
            Return Visibility.Visible
        End Get
    End Property
    Public ReadOnly Property PreviousChatVisibility() As Visibility
        Get
            If PreviousChatVisible Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property CornerRadius() As Integer
        Get
            Return Globals.MyTheme.CornerRadius
        End Get
    End Property

    ''' <summary>
    ''' Toggles between grid and card display each time the button is clicked.
    ''' </summary>
    Private Sub BtnGridView_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            blnGridView = Not blnGridView
            SetGridView()
        Catch ex As Exception
            SystemError("MissedChatsControl.btnGridView")
        End Try
    End Sub

    ''' <summary>
    ''' Only one control is bound to View at a time; the other's ItemsSource is cleared, and the
    ''' button glyph is swapped to show the other mode. View must already exist, which Update
    ''' guarantees.
    ''' </summary>
    Private Sub SetGridView()
        Try
            If blnGridView Then
                ListMissedChats.ItemsSource = Nothing
                btnGridView.Content = ChrW(Convert.ToInt32("f009", 16))
                If FlexGridMissedChats.ItemsSource Is Nothing Then FlexGridMissedChats.ItemsSource = View
                View.Refresh()
                TabMissedChatsGrid.IsSelected = True
                ' Sizes columns to content after the grid is bound and refreshed.
                AutoSizeCols(FlexGridMissedChats)
            Else
                btnGridView.Content = ChrW(Convert.ToInt32("f03a", 16))
                If ListMissedChats.ItemsSource Is Nothing Then ListMissedChats.ItemsSource = View
                FlexGridMissedChats.ItemsSource = Nothing
                TabMissedChatsCard.IsSelected = True
                View.Refresh()
            End If
        Catch ex As Exception
            SystemError("MissedChatsControl.SetGridView")
        End Try

    End Sub

    ''' <summary>
    ''' The first call builds the collection and view; each call then syncs the data, sets the
    ''' timer, reapplies the display mode and refreshes the title.
    ''' </summary>
    Public Sub Update()
        Try
            If MissedChatsView Is Nothing Then
                MissedChatsView = New colMissedChatsListView
                View = CollectionViewSource.GetDefaultView(MissedChatsView)
                ' Rows are grouped by GroupHeading and sorted first by GroupOrder, then by
                ' GroupSort, so group order does not depend on the heading text.
                Dim GroupingDescription As New PropertyGroupDescription("GroupHeading")
                View.GroupDescriptions.Add(GroupingDescription)
                Dim OrderSort As New SortDescription("GroupOrder", ListSortDirection.Ascending)
                Dim NameSort As New SortDescription("GroupSort", ListSortDirection.Ascending)
                View.SortDescriptions.Add(OrderSort)
                View.SortDescriptions.Add(NameSort)
                View.Filter = New Predicate(Of Object)(AddressOf MissedChatContains)
            End If
            If WhosOn IsNot Nothing AndAlso WhosOn.MissedChats IsNot Nothing Then
                MissedChatsView.Update(WhosOn.MissedChats)
                If Not blnLoaded Then
                    blnLoaded = True
                    ' Over 100 missed chats on the first load switches to grid mode; later updates
                    ' keep whatever mode the user has chosen.
                    If WhosOn.MissedChats.Count > 100 Then
                        blnGridView = True
                    End If
                End If
                StartStopWaitingTimer()
            End If
            ' Runs even when WhosOn or its list is missing, so the active control is still bound
            ' to View.
            SetGridView()
            FirePropertyChanged("ListTitle")
        Catch ex As Exception
            SystemError("MissedChatsControl.Update")
        End Try
    End Sub

    ''' <summary>
    ''' Filter for View: an empty search accepts every row, a search keeps only wrapper rows whose
    ''' HasText matches, and any exception accepts the row rather than hiding it.
    ''' </summary>
    Public Function MissedChatContains(ur As Object) As Boolean
        Try
            If SearchText.Length = 0 Then Return True
            Dim MissedChat As clsMissedChatsListView = TryCast(ur, clsMissedChatsListView)
            If MissedChat IsNot Nothing Then
                If MissedChat.HasText(SearchText) Then Return True
            End If
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Refreshes one row from the server-side list; does nothing until Update has created the
    ''' collection.
    ''' </summary>
    Public Sub UpdateSingleMissedChat(ThisMissedChat As clsChatMissed)
        Try
            If MissedChatsView IsNot Nothing AndAlso WhosOn IsNot Nothing AndAlso WhosOn.MissedChats IsNot Nothing Then
                MissedChatsView.UpdateSingle(WhosOn.MissedChats, ThisMissedChat)
            End If
        Catch ex As Exception
            SystemError("MissedChatsControl.UpdateSingleMissedChat")
        End Try
    End Sub

    ''' <summary>
    ''' Brings the view in line with chats that are no longer in WhosOn.MissedChats.
    ''' </summary>
    Public Sub RemoveMissedChats()
        Try
            If MissedChatsView IsNot Nothing AndAlso WhosOn IsNot Nothing Then
                MissedChatsView.UpdateDeleted(WhosOn.MissedChats)
            End If
        Catch ex As Exception
            SystemError("MissedChatsControl.RemoveMissedChats")
        End Try
    End Sub


    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' SelectMissedChat runs only when the selected ChatUID differs from the current one, so
    ''' re-selecting the same row does not fetch the previous chat again.
    ''' </summary>
    Private Sub ListMissedChats_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListMissedChats.SelectionChanged
        Try
            If ListMissedChats.SelectedItem IsNot Nothing Then
                Dim myRow As clsMissedChatsListView = TryCast(ListMissedChats.SelectedItem, clsMissedChatsListView)
                If myRow IsNot Nothing Then
                    Dim Changed As Boolean
                    If SelectedMissedChat Is Nothing Then
                        Changed = True
                    Else
                        If SelectedMissedChat.ChatUID <> myRow.ChatUID Then Changed = True
                    End If
                    If Changed Then SelectMissedChat(myRow.ChatUID)
                End If
            End If
        Catch ex As Exception
            SystemError("MissedChatsControl.SelectionChanged")
        End Try
    End Sub

    Private Sub ListMissedChats_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ListMissedChats.PreviewMouseLeftButtonDown
        Try
            ' Runs before selection changes and finds the ListBoxItem under the click, whose Tag
            ' holds the ChatUID; clicking the row that is already selected still calls
            ' SelectMissedChat, since SelectionChanged would not fire. A Nothing Tag throws here
            ' and the exception is swallowed.
            Dim ClickedItem As ListBoxItem = TryCast(System.Windows.Controls.ItemsControl.ContainerFromElement(TryCast(sender, ListBox), TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)
            If ClickedItem IsNot Nothing Then
                Dim MissedChatUID As String = ClickedItem.Tag.ToString()
                If MissedChatUID.Length > 0 Then
                    SelectMissedChat(MissedChatUID)
                End If
            End If
        Catch
        End Try
    End Sub


    Private Sub FlexGridMissedChats_SelectionChanged(ByVal sender As Object, ByVal e As C1.WPF.FlexGrid.CellRangeEventArgs) Handles FlexGridMissedChats.SelectionChanged
        Try
            ' CType throws if the selected item is not a wrapper row; the exception is swallowed
            ' and nothing is selected.
            Dim ClickedItem As clsMissedChatsListView = CType(FlexGridMissedChats.SelectedItem, clsMissedChatsListView)
            If ClickedItem IsNot Nothing Then
                SelectMissedChat(ClickedItem.ChatUID)
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Unknown ChatUIDs are ignored. If the detail is already held the panel is filled at once;
    ''' otherwise the fetch is requested and the row is refreshed to reflect it.
    ''' </summary>
    Public Sub SelectMissedChat(ChatUID As String)
        Try
            Dim ThisMissedChat As clsChatMissed = WhosOn.MissedChats.MissedChatFromChatUID(ChatUID)
            If ThisMissedChat Is Nothing Then Exit Sub
            If ThisMissedChat.PreviousChat.ChatDetailReceived Then
                SelectedMissedChat = ThisMissedChat
                UpdatePreviousChat(ThisMissedChat.PreviousChat)
            Else
                SelectedMissedChat = ThisMissedChat
                WhosOn.GetPreviousChat(ThisMissedChat.Site, ThisMissedChat.PreviousChat)
                UpdateSingleMissedChat(ThisMissedChat)
            End If
            ' The layout is updated first so ScrollIntoView can locate the selected item's
            ' container.
            ListMissedChats.UpdateLayout()
            ListMissedChats.ScrollIntoView(ListMissedChats.SelectedItem)
        Catch ex As Exception
            SystemError("MissedChatsControl.SelectChat")
        End Try
    End Sub

    Public Sub UpdatePreviousChat(ThisPreviousChat As clsPreviousChat)
        Try
            If SelectedMissedChat Is Nothing Then Exit Sub
            ' A previous chat for another missed chat is ignored only while the panel is visible;
            ' while hidden, whatever arrives is shown.
            If ThisPreviousChat.ChatUID <> SelectedMissedChat.ChatUID And PreviousChatVisible Then Exit Sub
            ' A new visitor object is built for each fill and carries only the name and site from
            ' the selected chat.
            PreviousChatChattingVisitor = New clsChattingVisitor(WhosOn)
            PreviousChatChattingVisitor.VisitorName = ThisPreviousChat.VisitorName
            PreviousChatChattingVisitor.Site = SelectedMissedChat.Site
            PreviousChatView.ThisChattingVisitor = PreviousChatChattingVisitor
            PreviousChatView.ThisPreviousChat = ThisPreviousChat
            PreviousChatView.ThisMissedChat = SelectedMissedChat
            PreviousChatView.MissedChatsControl = Me
            PreviousChatView.FromMissedChats = True
            ' Tells the panel which view it was opened from.
            PreviousChatView.FromMissedChatsGrid = blnGridView
            PreviousChatView.WhosOn = WhosOn
            PreviousChatView.FillChat()
            PreviousChatVisible = True
            FirePropertyChanged("PreviousChatVisibility")
            ListMissedChats.UpdateLayout()
            If ListMissedChats.SelectedItem IsNot Nothing Then ListMissedChats.ScrollIntoView(ListMissedChats.SelectedItem)
        Catch ex As Exception
            SystemError("MissedChatsControl.UpdatePreviousChat")
        End Try
    End Sub

    Public Sub UpdateDeletedChat(ChatUID As String)
        ' On Error Resume Next lets the deletion continue when there is no selection or no view
        ' yet.
        On Error Resume Next
        If SelectedMissedChat IsNot Nothing Then
            If SelectedMissedChat.ChatUID = ChatUID Then SelectedMissedChat = Nothing
        End If
        MissedChatsView.DeleteChat(ChatUID)
    End Sub

    Public Sub FillNewLines(ChatUID As String)
        If SelectedMissedChat Is Nothing Then Exit Sub
        ' New response lines are added only when the panel is showing this same chat.
        If ChatUID <> SelectedMissedChat.ChatUID Or PreviousChatVisible = False Then Exit Sub
        PreviousChatView.FillNewMissedChatResponseLines(True)
    End Sub

    ''' <summary>
    ''' Hides the panel, clears the selection, then refreshes the closed chat's row so its card
    ''' reflects the new state.
    ''' </summary>
    Public Sub PreviousChatWindowClose(ThisPreviousChat As clsPreviousChat)
        Try
            PreviousChatVisible = False
            SelectedMissedChat = Nothing
            FirePropertyChanged("PreviousChatVisibility")
            Dim ThisMissedChat As clsChatMissed = WhosOn.MissedChats.MissedChatFromChatUID(ThisPreviousChat.ChatUID)
            If ThisMissedChat IsNot Nothing Then UpdateSingleMissedChat(ThisMissedChat)
            If ListMissedChats.SelectedItem IsNot Nothing Then ListMissedChats.ScrollIntoView(ListMissedChats.SelectedItem)
        Catch ex As Exception
            SystemError("SiteControl.PreviousChatWindowClose")
        End Try
    End Sub

    Private Sub AutoSizeCols(ByVal Gd As C1.WPF.FlexGrid.C1FlexGrid)
        On Error Resume Next
        ' Sizes every column except the last and skips empty grids; On Error Resume Next swallows
        ' sizing errors.
        If Gd.Rows.Count > 0 Then Gd.AutoSizeColumns(0, Gd.Columns.Count - 2, 2.0, True, False)
    End Sub

    ''' <summary>
    ''' Stores the search text and refreshes View so MissedChatContains filters again with it.
    ''' </summary>
    Private Sub ChatSearch_SearchRequested(Text As String) Handles ChatSearch.SearchRequested
        SearchText = Text
        View.Refresh()
    End Sub

End Class
