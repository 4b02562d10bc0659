' The chat list of the Chats tab and, with ClosedChatsOnly, of the Closed tab; a click opens the chat through ApplicationMainWindow.ChatClicked.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports WhosOnClientCore

''' <summary>
''' The chats are grouped by GroupStatus and sorted by GroupSort, which colChattingVisitorsListView
''' gives each row; its IsVisible carries the search.
''' </summary>
Public Class ChattingVisitorsControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public WhosOn As clsServer
    Private ReadOnly ChatsList As New colChattingVisitorsListView
    Private ReadOnly View As CollectionView
    Private SearchText As String = ""
    Private WithEvents ChatSearch As New SearchInputControl
    Private WithEvents WaitingTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        ChatSearch.ToolTipText = TextString("lblTipSearchChats", "Search Chats")
        ContentSearch.Content = ChatSearch
        View = CType(CollectionViewSource.GetDefaultView(ChatsList), CollectionView)
        View.GroupDescriptions.Add(New PropertyGroupDescription("GroupStatus"))
        View.SortDescriptions.Add(New SortDescription("GroupSort", ListSortDirection.Ascending))
        View.Filter = New Predicate(Of Object)(AddressOf ChatIsVisible)
    End Sub

    Public Property ClosedChatsOnly As Boolean
        Get
            Return ChatsList.IsClosedChats
        End Get
        Set(value As Boolean)
            ChatsList.IsClosedChats = value
            FirePropertyChanged("ListTitle")
        End Set
    End Property

    ''' <summary>
    ''' The chats this list shows: the closed ones or the current ones.
    ''' </summary>
    Private ReadOnly Property Chats As ChattingVisitors
        Get
            If WhosOn Is Nothing Then Return Nothing
            If ClosedChatsOnly Then Return WhosOn.ClosedChats Else Return WhosOn.ChattingVisitors
        End Get
    End Property

    Public Sub Update()
        Try
            If Chats Is Nothing Then Exit Sub
            ChatsList.Update(Chats, SearchText)
            ' A changed row moves to its new group and place, and is shown or hidden, only when the
            ' view is refreshed.
            View.Refresh()
            If Not ClosedChatsOnly AndAlso Not WaitingTimer.IsEnabled Then WaitingTimer.Start()
            FirePropertyChanged("ListTitle")
        Catch
            SystemError("ChattingVisitorsControl.Update")
        End Try
    End Sub

    Public Sub UpdateSingleChattingVisitor(ByVal ThisChattingVisitor As clsChattingVisitor)
        Try
            If Chats Is Nothing Then Exit Sub
            ChatsList.UpdateSingle(Chats, ThisChattingVisitor, SearchText)
            View.Refresh()
            FirePropertyChanged("ListTitle")
        Catch
            SystemError("ChattingVisitorsControl.UpdateSingleChattingVisitor")
        End Try
    End Sub

    Public Sub RemoveChattingVisitors()
        Try
            If Chats Is Nothing Then Exit Sub
            ChatsList.UpdateDeleted(Chats)
            FirePropertyChanged("ListTitle")
        Catch
            SystemError("ChattingVisitorsControl.RemoveChattingVisitors")
        End Try
    End Sub

    ''' <summary>
    ''' Once a second the waiting times of the rows are brought up to date, and a chat that nobody
    ''' has taken raises the main window's popup after 30 and after 60 seconds (it shows each at most
    ''' once per chat). The timer stops with the session; a new session makes new lists.
    ''' </summary>
    Private Sub WaitingTimer_Tick(sender As Object, e As EventArgs) Handles WaitingTimer.Tick
        Try
            If WhosOn Is Nothing OrElse Not WhosOn.IsConnected Then
                WaitingTimer.Stop()
                Exit Sub
            End If
            ChatsList.UpdateWaitingTimeOnly(WhosOn.ChattingVisitors)
            For Each P As KeyValuePair(Of String, clsChattingVisitor) In WhosOn.ChattingVisitors.Dictionary
                Dim CV As clsChattingVisitor = P.Value
                If CV.TalkingToConnection = 0 AndAlso Not CV.IsOtherOperator AndAlso Not CV.IsRemoved AndAlso CV.Chat.IsActive Then
                    If CV.WaitedForSeconds >= 60 Then
                        ApplicationMainWindow.ShowWaitingNotification(CV, True)
                    ElseIf CV.WaitedForSeconds >= 30 Then
                        ApplicationMainWindow.ShowWaitingNotification(CV)
                    End If
                End If
            Next
        Catch
            SystemError("ChattingVisitorsControl.WaitingTimer_Tick")
        End Try
    End Sub

    Private Function ChatIsVisible(ByVal Item As Object) As Boolean
        Dim Row As clsChattingVisitorsListView = TryCast(Item, clsChattingVisitorsListView)
        Return Row Is Nothing OrElse Row.IsVisible
    End Function

    Private Sub ChatSearch_SearchRequested(ByVal Text As String) Handles ChatSearch.SearchRequested
        SearchText = Text
        Update()
    End Sub

    Public ReadOnly Property ChatsView As CollectionView
        Get
            Return View
        End Get
    End Property
    Public ReadOnly Property ListTitle As String
        Get
            If ClosedChatsOnly Then
                If ChatsList.Count > 0 Then Return DefaultTextStrings.ClosedChats & ": " & ChatsList.Count.ToString
                Return DefaultTextStrings.NoClosedChats
            End If
            If ChatsList.CountActive > 0 Then Return DefaultTextStrings.ActiveChats & ": " & ChatsList.CountActive.ToString
            Return DefaultTextStrings.NoActiveChats
        End Get
    End Property
    Public ReadOnly Property ListViewWidth As Integer
        Get
            Return ListViewDefaultWidth
        End Get
    End Property

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only a click opens a chat: a click on a waiting chat takes it, so the selection the list
    ''' keeps through its updates must not. Tag holds the ChatUID.
    ''' </summary>
    Private Sub ListChats_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ListChats.PreviewMouseLeftButtonDown
        Try
            Dim ClickedItem As ListBoxItem = TryCast(ItemsControl.ContainerFromElement(ListChats, TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)
            If ClickedItem IsNot Nothing AndAlso ClickedItem.Tag IsNot Nothing Then
                ApplicationMainWindow.ChatClicked(ClickedItem.Tag.ToString)
            End If
        Catch
            SystemError("ChattingVisitorsControl.ListChats_PreviewMouseLeftButtonDown")
        End Try
    End Sub
End Class
