' Shows the operators connected to a server in a WPF list, optionally grouped by status, filtered
' by team search or the user's own group, with a broadcast panel for admin users. The operator
' collection and its CollectionView are created on demand by SetUpView, the first time Update,
' UpdateSingleOperator or the XML setter runs. After each change, PropertyChanged is raised for
' ListTitle and BroadcastVisibility so that bound elements re-read them. Selecting or clicking an
' operator passes its connection number to the main window.
Imports System.ComponentModel
Imports System.Windows
Imports WhosOnClientCore
Public Class OperatorsControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly WhosOn As clsServer
    Private Operators As colOperatorsListView
    Private View As System.Windows.Data.CollectionView
    Private blnBroadCastOpen As Boolean
    Private WithEvents TeamSearch As SearchInputControl

    Public Sub New(ByVal ForServer As clsServer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        WhosOn = ForServer
        ' The control is its own binding source, so XAML bindings resolve to properties such as
        ' ListTitle, OperatorsView and BroadcastOpen, and FirePropertyChanged refreshes them.
        Me.DataContext = Me
        TeamSearch = New SearchInputControl
        TeamSearch.ToolTipText = TextString("lblTipSearchTeam", "Search Team", "", "", "")
        ContentSearch.Content = TeamSearch
    End Sub

    ''' <summary>
    ''' FirstRun is cleared only when the filter gets auto-checked. If the first update sees 10
    ''' operators, it stays True, and a later update that sees 16 checks the box. After that the
    ''' user's choice is never overridden.
    ''' </summary>
    Private FirstRun As Boolean = True
    Public Sub Update()
        Try
            If Operators Is Nothing Then SetUpView()
            If WhosOn IsNot Nothing Then
                Operators.Update(False)
                If FirstRun AndAlso Operators.Count > 15 Then chkOperatorShowMyGroupOnly.IsChecked = True : FirstRun = False
            End If
            ' Refresh re-sorts and regroups the view so that an operator whose status changed
            ' moves into the right status group.
            If ShowOperatorStatusGroups Then View.Refresh()
            FirePropertyChanged("ListTitle")
            FirePropertyChanged("BroadcastVisibility")
        Catch ex As Exception
            SystemError("OperatorsControl.Update", "")
        End Try
    End Sub

    ''' <summary>
    ''' Before any view exists the getter returns an empty string. The setter builds the view first,
    ''' so XML can be loaded before the first Update.
    ''' </summary>
    Public Property OperatorsXML As String
        Get
            If Operators IsNot Nothing Then Return Operators.XML Else Return ""
        End Get
        Set(value As String)
            If Operators Is Nothing Then SetUpView()
            Operators.XML = value
        End Set
    End Property
    Public ReadOnly Property OperatorsXMLFileName As String
        Get
            ' Gives one file per server in the user's application data folder. For example, server
            ' "abc" gives "...\operators_abc.xml".
            Return My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\operators_" & WhosOnServer & ".xml"
        End Get
    End Property

    Public ReadOnly Property OperatorsView As System.Windows.Data.CollectionView
        Get
            Return View
        End Get
    End Property

    Private Sub SetUpView()
        Try
            Operators = New colOperatorsListView(WhosOn)
            Operators.ShowOfflineOperators = ShowOperatorsWhenOffline
            ' GetDefaultView returns the collection's shared default view, so any other control
            ' bound to the same collection sees this grouping and sorting.
            View = CType(System.Windows.Data.CollectionViewSource.GetDefaultView(Operators), System.Windows.Data.CollectionView)
            ' Groups by the status text but sorts by the Status value, so groups follow status
            ' order rather than alphabetical order.
            If ShowOperatorStatusGroups Then
                Dim groupDescription = New System.Windows.Data.PropertyGroupDescription("StatusText")
                View.GroupDescriptions.Clear()
                View.GroupDescriptions.Add(groupDescription)
                Dim sort = New SortDescription("Status", ListSortDirection.Ascending)
                View.SortDescriptions.Clear()
                View.SortDescriptions.Add(sort)
            End If
            FirePropertyChanged("OperatorsView")
        Catch ex As Exception
            SystemError("OperatorsControl.SetupView", "")
        End Try
    End Sub
    ''' <summary>
    ''' Re-applies or removes grouping after the settings change. If it is called before SetUpView
    ''' has run, the exception is caught and nothing changes.
    ''' </summary>
    Public Sub SetGrouping()
        Try
            If ShowOperatorStatusGroups Then
                Dim groupDescription = New System.Windows.Data.PropertyGroupDescription("StatusText")
                View.GroupDescriptions.Clear()
                View.GroupDescriptions.Add(groupDescription)
                Dim sort = New SortDescription("Status", ListSortDirection.Ascending)
                View.SortDescriptions.Clear()
                View.SortDescriptions.Add(sort)
            Else
                View.GroupDescriptions.Clear()
                View.SortDescriptions.Clear()
            End If
            Operators.ShowOfflineOperators = ShowOperatorsWhenOffline
            View.Refresh()
        Catch : End Try
    End Sub

    Public Sub UpdateSingleOperator(ThisConnectedUser As clsConnectedUser)
        Try
            If Operators Is Nothing Then SetUpView()
            ' The view is refreshed only when the collection reports that the operator changed and
            ' grouping is on.
            If Operators.UpdateSingleOperator(ThisConnectedUser, False) AndAlso ShowOperatorStatusGroups Then View.Refresh()
            FirePropertyChanged("ListTitle")
            FirePropertyChanged("BroadcastVisibility")
            ' Chatting visitors are looked up by "^" plus the connection number, so connection 42
            ' gives the key "^42". If that visitor is shown in the selected chat view, its
            ' location display is refreshed.
            Dim ThisChattingVisitor = WhosOn.ChattingVisitors("^" & ThisConnectedUser.Connection.ToString)
            If ThisChattingVisitor IsNot Nothing AndAlso SelectedChatView IsNot Nothing AndAlso
            SelectedChatView.ThisChattingVisitor Is ThisChattingVisitor Then
                SelectedChatView.VisitorLocationRefresh()
            End If
        Catch ex As Exception
            SystemError("OperatorsControl.UpdateSingleOperator", "")
        End Try
    End Sub
    Public Sub RemoveSingleOperator(ByVal UserName As String)
        Try
            ' This method does not create the list. Notifications are raised only when an operator
            ' was actually removed.
            If Operators IsNot Nothing AndAlso Operators.RemoveSingleOperator(UserName) Then
                If ShowOperatorStatusGroups Then View.Refresh()
                FirePropertyChanged("ListTitle")
                FirePropertyChanged("BroadcastVisibility")
            End If
        Catch ex As Exception
            SystemError("OperatorsControl.RemoveSingleOperator", "")
        End Try
    End Sub
    ''' <summary>
    ''' Relies on the collection already existing. The search runs inside the collection, not
    ''' through a view filter.
    ''' </summary>
    Private Sub TeamSearch_SearchRequested(ByVal Text As String) Handles TeamSearch.SearchRequested
        Operators.UpdateForSearch(Text, False)
    End Sub

    Public ReadOnly Property ListTitle As String
        Get
            ' With 3 operators the title is the connected-operators text followed by ": 3". With
            ' none, the text ends in ": " with no number.
            If Operators IsNot Nothing Then _
                Return DefaultTextStrings.ConnectedOperators & ": " & IIf(Operators.Count > 0, _
                    Operators.Count.ToString, "").ToString Else Return ""
        End Get
    End Property
    Public ReadOnly Property BroadcastVisibility As Visibility
        Get
            ' The broadcast button is shown only for an admin user on a server where
            ' WhosOnIs18Server is set, and only after the list exists.
            If WhosOn IsNot Nothing AndAlso Operators IsNot Nothing AndAlso MyConnectedUser IsNot Nothing AndAlso
                WhosOnIs18Server And MyConnectedUser.Rights.Admin Then Return Visibility.Visible _
                    Else Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property BroadcastOpen As Visibility
        Get
            If blnBroadCastOpen Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property
    ''' <summary>
    ''' Public so that other code can make bound elements re-read a property. Exceptions thrown by
    ''' handlers are caught here.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch : End Try
    End Sub

    Private Sub ListOperators_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListOperators.SelectionChanged
        Try
            If ListOperators.SelectedItem IsNot Nothing Then
                Dim ThisOperator As clsOperatorListView = TryCast(ListOperators.SelectedItem, clsOperatorListView)
                ' Both selection and mouse-down report a click, so OperatorClicked can be reached
                ' twice for one click.
                If ThisOperator IsNot Nothing Then If ApplicationMainWindow IsNot Nothing Then ApplicationMainWindow.OperatorClicked(ThisOperator.Connection)
            End If
        Catch : End Try
    End Sub

    Private Sub ListOperators_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListOperators.PreviewMouseLeftButtonDown
        Try
            ' Finds the list item under the click from the original source element. Clicks outside
            ' any item give Nothing and are ignored.
            Dim ListViewItem As System.Windows.Controls.ListBoxItem = TryCast(System.Windows.Controls.ItemsControl.ContainerFromElement(TryCast(sender, System.Windows.Controls.ListBox), TryCast(e.OriginalSource, DependencyObject)), System.Windows.Controls.ListBoxItem)
            If ListViewItem IsNot Nothing Then
                ' The item's Tag holds the connection number as text. An empty Tag is skipped, and
                ' a missing Tag throws, which the Catch absorbs.
                Dim ID As String = ListViewItem.Tag.ToString
                If ID.Length > 0 Then
                    If ApplicationMainWindow IsNot Nothing Then ApplicationMainWindow.OperatorClicked(CInt(ID))
                End If
            End If
        Catch : End Try
    End Sub

    Private Sub btnBroadCast_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        On Error Resume Next
        ' Toggles the broadcast panel and moves focus to the message box when it opens.
        blnBroadCastOpen = Not blnBroadCastOpen
        FirePropertyChanged("BroadcastOpen")
        If blnBroadCastOpen Then txtBroadcast.Focus()
    End Sub

    Private Sub btnBroadcastSend_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Empty messages are not sent. After a send, the panel closes and the text is cleared.
            If txtBroadcast.Text.Length = 0 Then Exit Sub
            WhosOn.SendBroadcastMessage(txtBroadcast.Text)
            blnBroadCastOpen = False
            txtBroadcast.Text = ""
            FirePropertyChanged("BroadcastOpen")
        Catch : End Try
    End Sub

    Private Sub chkOperatorShowMyGroupOnly_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs)
        ' IsChecked is a nullable Boolean, so Value is used to get the plain Boolean.
        Operators.ShowOnlyMyGroup = chkOperatorShowMyGroupOnly.IsChecked.Value
    End Sub
End Class
