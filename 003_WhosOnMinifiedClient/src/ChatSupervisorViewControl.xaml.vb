Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports C1.WPF.FlexGrid
Imports WhosOnClientCore

''' <summary>
''' Supervisor screen with two tabs. Card view shows both the active and waiting lists; grid view
''' shows only the active list and a detail panel for the selected chat.
''' </summary>
Public Class ChatSupervisorViewControl
    Inherits UserControl
    Implements INotifyPropertyChanged
    '*************************************************************************************************
    '* One of the UI screens for listening to chats live. It lists currently live chats
    '* If windows has the focus, then you'll be listening only, if you click on the UI screen
    '* as the operator then ListenMode will be turned off so that the operator can chat.
    '* The only way to get ListenMode back again is to click once on a chat and then click off again.
    '*************************************************************************************************

    '******************************************************************************************************
    '* List could have lots of entries to manage. The layerdata grid is used, so the PropertyChanged need
    '* to not have to be specific property changed event just fire property changes.
    '******************************************************************************************************
    Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    '***********************************************************************************************
    '* Keeps a reference to the server so when real time updates take place it can be passed on.
    '***********************************************************************************************
    Public WhosOn As clsServer

    '***********************************************************************************************
    '* Collection of controls for the waiting and non waiting and active chats.
    '***********************************************************************************************
    Private ChatsActive As colChatSupervisorItems
    ''' <summary>
    ''' Created and given the server lazily in SetupView, so it is Nothing until the first Update or
    ''' UpdateSingleChattingVisitor call.
    ''' </summary>
    Private ChatsWaiting As colChatSupervisorItems

    '***********************************************************************************************
    '* View just for the card view so that we can sort by waiting first and then by time started
    '***********************************************************************************************
    Private View As CollectionView

    '***********************************************************************************************
    '* List of controls for the active chats
    '***********************************************************************************************
    Private blnGridView As Boolean
    Private ThisListenChat As ChatSupervisorControl
    ''' <summary>
    ''' Compared with the total number of chatting visitors on the server, not with the listed
    ''' items. For example, 17 visitors of any kind switch to grid view, even if only 3 can be
    ''' monitored.
    ''' </summary>
    Private intMaxBeforeGrid As Integer = 16

    Public Sub New()
        MyBase.New()
        'This call is required by the designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        DataContext = Me
        With FlexGridChats
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()
            .AllowDragging = AllowDragging.Columns
            .AllowResizing = AllowResizing.Columns
            .ColumnHeaders.Rows(0).Height = 28
            .CellFactory = New clsFlexGridCellFactory
            .GroupHeaderConverter = New clsFlexGridGroupHeaderConverter
            .EnableFiltering(False)
        End With

    End Sub

    '********************************************************************************
    '* visibility of a main control on the page
    '* Visible when a chat has been selected for listening, collapsed if not.
    '********************************************************************************
    Public ReadOnly Property ListenChatVisibility As Visibility
        Get
            If ThisListenChat Is Nothing Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    '********************************************************************************
    '* Title showing states of chats
    '********************************************************************************
    Public ReadOnly Property ListTitle As String
        Get
            If WhosOn Is Nothing Then Return ""
            ' Counts come from ChatWaitingForOperator over every monitorable chat, not from the
            ' two lists. They can differ from what is shown, including chats beyond the 100 cap.
            ' For example, 2 waiting and 5 active give the waiting text ": 2, " then the active
            ' text ": 5". When both counts are 0, NoActiveChats is shown.
            Dim WaitingCount = WhosOn.ChattingVisitors.Dictionary.Where(Function(x) x.Value.CanMonitor).Where(Function(x)
                                                                                                                   Return x.Value.Chat.ChatWaitingForOperator
                                                                                                               End Function).Count
            Dim NotWaitingCount = WhosOn.ChattingVisitors.Dictionary.Where(Function(x) x.Value.CanMonitor).Where(Function(x)
                                                                                                                      Return x.Value.Chat.ChatWaitingForOperator = False
                                                                                                                  End Function).Count
            Dim strReply As String = String.Empty
            If WaitingCount > 0 Then strReply = DefaultTextStrings.WaitingChats & ": " & WaitingCount.ToString
            If NotWaitingCount > 0 Then
                If strReply.Length > 0 Then strReply &= ", "
                strReply &= DefaultTextStrings.ActiveChats & ": " & NotWaitingCount.ToString
            End If
            If strReply.Length = 0 Then strReply = DefaultTextStrings.NoActiveChats
            Return strReply
        End Get
    End Property

    '********************************************************************************
    '* Removes ended chats from the lists on the screen
    '********************************************************************************
    Public Sub Remove()
        Try
            If WhosOn Is Nothing Then Exit Sub
            ' Before the first SetupView both lists are Nothing. SetupView creates them together,
            ' so checking one is enough.
            If ChatsActive Is Nothing Then Exit Sub
            ChatsActive.RemoveItems()
            ChatsWaiting.RemoveItems()
            ' Runs after removal so a selected chat that was just removed clears the detail panel.
            SetSelectedRow()
            FirePropertyChanged("ListTitle")
            FirePropertyChanged("ListenChatVisibility")

        Catch ex As Exception
            Globals.SystemError("ChattingSupervisorViewControl.Remove", "")
        End Try
    End Sub

    '********************************************************************************
    '* Update periodically comes in to check that the list in on the required tab
    '********************************************************************************
    Public Sub Update()
        Try
            If WhosOn Is Nothing Then Exit Sub
            ' Must run first: it creates the lists and decides blnGridView, which is then passed
            ' to both updates.
            SetupView()
            ChatsActive.Update(blnGridView)
            ChatsWaiting.Update(blnGridView)
            FirePropertyChanged("ListTitle")
            FirePropertyChanged("ListenChatVisibility")
            SetSelectedRow()
        Catch ex As Exception
            Globals.SystemError("ChattingSupervisorViewControl.Update", "")
        End Try
    End Sub

    '********************************************************************************
    '* Set's the row selected after an update
    '********************************************************************************
    Private Sub SetSelectedRow()
        On Error Resume Next
        If ThisListenChat Is Nothing Then Exit Sub

        'Check that it's actually in the list of active chats
        If Not ChatsActive.Contains(ThisListenChat) Then
            ThisListenChat = Nothing
            FirePropertyChanged("ListenChatVisibility")
        End If

        If ThisListenChat Is Nothing Then Exit Sub
        'Find and select the row
        Dim intRowCount = FlexGridChats.Rows.Count
        For intIndex = 0 To intRowCount - 1
            If FlexGridChats.Rows(intIndex).DataItem Is ThisListenChat Then
                FlexGridChats.Select(intIndex, 0, intIndex, FlexGridChats.Columns.Count - 1, True)
                Exit For
            End If
        Next
        FlexGridChats.SelectedItem = ThisListenChat

    End Sub

    '********************************************************************************
    '* Update periodically comes in to check that the list in on the required tab
    '********************************************************************************
    Public Sub UpdateSingleChattingVisitor(ThisChattingVisitor As clsChattingVisitor)
        Try
            ' Creates the lists if this is the first call, so a single-visitor update can arrive
            ' before any full Update.
            SetupView()
            ' Both lists are given the chat, and each keeps, adds or drops it by its own filter.
            ' This is how a chat moves between waiting and active.
            ChatsActive.UpdateSingleChattingVisitor(ThisChattingVisitor, blnGridView)
            ChatsWaiting.UpdateSingleChattingVisitor(ThisChattingVisitor, blnGridView)
            SetSelectedRow()
            FirePropertyChanged(NameOf(ListTitle))
        Catch ex As Exception
            Globals.SystemError("ChattingSupervisorViewControl.UpdateSingleChattingVisitor", "")
        End Try
    End Sub

    '***********************************************************************************************
    '* Fired when a property is changed that requires the UI to be updated
    '***********************************************************************************************
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch ex As System.Exception
            'When shutting down program sometimes throws an error with events so just ignore it
        End Try
    End Sub

    '********************************************************************************
    '* Setup the View for sorting the card order in the list
    '********************************************************************************
    Private Sub SetupView()
        Try
            If ChatsActive Is Nothing Then
                ChatsActive = New colChatSupervisorItems
            End If
            If ChatsWaiting Is Nothing Then
                ChatsWaiting = New colChatSupervisorItems
                ChatsWaiting.OnlyWaiting = True
            End If
            If WhosOn IsNot Nothing Then
                If ChatsActive.WhosOn Is Nothing Then ChatsActive.WhosOn = WhosOn
                If ChatsWaiting.WhosOn Is Nothing Then ChatsWaiting.WhosOn = WhosOn
                ' Only the active list is switched because the waiting list is not shown in grid
                ' view.
                If WhosOn.ChattingVisitors.Count > intMaxBeforeGrid Then
                    If Not blnGridView Then
                        'Changing from card view
                        blnGridView = True
                        ChatsActive.SetGridView(True)
                    End If
                Else
                    'If in listen mode then turn it off as the chat list controls will not be able to get enough vertical height
                    If Not ThisListenChat Is Nothing Then
                        ThisListenChat.UsingGridViewingDetail = False
                        ContentChat.Content = Nothing
                        ThisListenChat = Nothing
                        FirePropertyChanged("ListenChatVisibility")
                    End If
                    If blnGridView Then
                        ChatsActive.SetGridView(False)
                    End If
                    blnGridView = False

                End If
            End If
            ' Runs on every update. The guards inside only reassign ItemsSource and tabs when they
            ' differ, so bindings are not reset each time.
            Me.SetGridView()
        Catch ex As System.Exception
            Globals.SystemError("ChattingSupervisorViewControl.SetupView", "")
        End Try
    End Sub

    '********************************************************************************
    '* Set the UI that corresponds to the View that has been chosen. 
    '********************************************************************************
    Private Sub SetGridView()
        Try
            If blnGridView Then
                ' Each mode unbinds the other view first, so the active items are bound to only
                ' one view at a time.
                If ItemsActive.ItemsSource IsNot Nothing Then ItemsActive.ItemsSource = Nothing
                If ItemsWaiting.ItemsSource IsNot Nothing Then ItemsWaiting.ItemsSource = Nothing
                If FlexGridChats.ItemsSource Is Nothing Then FlexGridChats.ItemsSource = ChatsActive
                If Not TabGrid.IsSelected Then TabGrid.IsSelected = True
            Else
                If ItemsActive.ItemsSource Is Nothing Then ItemsActive.ItemsSource = ChatsActive
                If ItemsWaiting.ItemsSource Is Nothing Then ItemsWaiting.ItemsSource = ChatsWaiting
                If FlexGridChats.ItemsSource IsNot Nothing Then FlexGridChats.ItemsSource = Nothing
                If Not TabCard.IsSelected Then TabCard.IsSelected = True
            End If
        Catch ex As Exception
            Globals.SystemError("MissedChatsControl.SetGridView", "")
        End Try
    End Sub

    ''' <summary>
    ''' The detail panel is only set from a grid selection. Card view has no selection path here.
    ''' </summary>
    Private Sub FlexGridChats_SelectionChanged(sender As Object, e As CellRangeEventArgs) Handles FlexGridChats.SelectionChanged
        Try
            Dim ThisItem As ChatSupervisorControl
            ThisItem = FlexGridChats.SelectedItem
            If Not ThisItem Is Nothing Then
                If Not ThisListenChat Is Nothing Then
                    If Not (ThisListenChat Is ThisItem) Then
                        ' Clears the detail flag on the previous chat so only the selected one
                        ' shows detail.
                        ThisListenChat.UsingGridViewingDetail = False
                    End If
                End If
                ThisListenChat = ThisItem
                ThisListenChat.UsingGridViewingDetail = True
                ' The selected list control itself is shown in the detail panel, not a copy.
                ContentChat.Content = ThisListenChat
                ThisListenChat.Update()
                FirePropertyChanged("ListenChatVisibility")
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
