' Routes events raised by the WhosOn client object to the window's views, and handles the custom
' title bar, the window buttons and tab switching. Server events for chats, operators, missed
' chats, visitors, canned responses, uploaded files and server status each forward to an update or
' remove routine. Most of these run inside Try blocks that report failures through SystemError, so
' a failing update does not leave the handler. Visitor events only reach SiteView when the
' affected site is the selected one, while the site list itself is refreshed through UpdateSite.
' Window state changes raise property-changed notifications for the bound button, border and
' tooltip properties, and tab selection swaps SelectedChat between visitor and operator chats,
' remembering the last of each kind.
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.Windows.Controls
Imports System.Web
Imports System.Windows.Input
Imports System.Windows.Media
Imports WhosOnClientCore
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports WpfScreenHelper
Imports System.Deployment.Application
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports WhosOnMinifiedClient.HomeTab

Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A typing change in a visitor chat refreshes the visitor chat list. For another operator's
    ''' chat, the matching connected user's IsTyping flag is copied from the chat before the
    ''' operator list is redrawn, so the team list reflects it.
    ''' </summary>
    Private Sub WhosOn_ChatTypingStatusChanged(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatTypingStatusChanged
        Try
            If e.IsOtherOperator = False Then
                UpdateChattingVisitors(e)
            Else
                Dim ConnUser = WhosOn.ConnectedUsers.ConnectedUserFromConnection(e.Connection)
                If ConnUser IsNot Nothing Then
                    ConnUser.IsTyping = e.Chat.IsOtherOperatorTyping
                End If
                UpdateOperators() 'Update Typing Status Etc?
            End If

            ' In both cases, the open chat view for this chat, if one is found, shows the typing
            ' state.
            Dim MyControl = FindChatViewControl(e)
            If MyControl IsNot Nothing Then MyControl.ShowTyping()
        Catch
            SystemError("MainWindow.WhosOn_ChatTypingStatusChanged", "")
        End Try
    End Sub


    ''' <summary>
    ''' A whole-list change redraws every operator, while the single-user events update or remove
    ''' just one entry; removal is keyed by a string.
    ''' </summary>
    Private Sub WhosOn_ConnectedUsersUpdated(sender As Object, e As EventArgs) Handles WhosOn.ConnectedUsersUpdated
        UpdateOperators()
    End Sub
    Private Sub WhosOn_ConnectedUserUpdated(sender As Object, e As clsConnectedUser) Handles WhosOn.ConnectedUserUpdated
        UpdateOperator(e)
    End Sub
    Private Sub WhosOn_ConnectedUserRemoved(sender As Object, e As String) Handles WhosOn.ConnectedUserRemoved
        RemoveOperator(e)
    End Sub

    Private Sub WhosOn_UsersUpdated(sender As Object, e As EventArgs) Handles WhosOn.UsersUpdated
        Try
            UpdateOperators()
        Catch
            SystemError("MainWindow.WhosOn_UsersUpdated", "")
        End Try
    End Sub

    ''' <summary>
    ''' A user record change is mapped to the connected user with the same user name; if no
    ''' connected user matches, nothing is redrawn.
    ''' </summary>
    Private Sub WhosOn_UserUpdated(sender As Object, e As clsUser) Handles WhosOn.UserUpdated
        Try
            Dim ConnUser = WhosOn.ConnectedUsers.ConnectedUserFromUserName(e.UserName)
            If ConnUser IsNot Nothing Then
                UpdateOperator(ConnUser)
            End If
        Catch
            SystemError("MainWindow.WhosOn_UserUpdated", "")
        End Try
    End Sub

    ''' <summary>
    ''' Missed chats follow the same pattern as operators: full refresh, single update, or removal
    ''' by string key.
    ''' </summary>
    Private Sub WhosOn_MissedChatsUpdated(sender As Object, e As EventArgs) Handles WhosOn.MissedChatsUpdated
        UpdateMissedChats()
    End Sub
    Private Sub WhosOn_MissedChatUpdated(sender As Object, e As clsChatMissed) Handles WhosOn.MissedChatUpdated
        UpdateMissedChat(e)
    End Sub
    Private Sub WhosOn_MissedChatRemoved(sender As Object, e As String) Handles WhosOn.MissedChatRemoved
        RemoveMissedChat(e)
    End Sub

    ''' <summary>
    ''' SiteView only gets the visitor when it is the panel currently shown and its site is the
    ''' visitor's site, compared by reference.
    ''' </summary>
    Private Sub WhosOn_VisitorUpdated(sender As Object, e As clsVisitor) Handles WhosOn.VisitorUpdated
        Try
            If SelectedSite IsNot Nothing Then
                If PanelChat.Content Is SiteView AndAlso SelectedSite Is e.Site Then
                    SiteView.UpdateVisitor(e)
                End If
            End If
            ' The ISDirty flag limits site list redraws to changes that marked the site. Clearing
            ' it after UpdateSite means the next event for the same site skips the redraw unless
            ' something sets the flag again.
            If e.Site.ISDirty Then
                UpdateSite(e.Site) 'Update the main site list
                e.Site.ISDirty = False
            End If
        Catch
            SystemError("MainWindow.WhosOn_VisitorUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' Handles a batch of visitors using the first visitor that has a site: every later visitor is
    ''' passed to SiteView when that first site is the selected one. For example, a batch of three
    ''' visitors whose first has site A, with A selected and the site view showing, gives three
    ''' UpdateVisitor calls; with B selected, it gives none.
    ''' </summary>
    Private Sub WhosOn_VisitorBatchUpdated(sender As Object, e As List(Of clsVisitor)) Handles WhosOn.VisitorBatchUpdated
        Try
            Dim ActiveSite As clsSite = Nothing
            If SelectedSite IsNot Nothing AndAlso PanelChat.Content Is SiteView Then
                For Each oVisitor In e
                    If ActiveSite Is Nothing Then ActiveSite = oVisitor.Site
                    If SelectedSite Is ActiveSite Then SiteView.UpdateVisitor(oVisitor)
                Next
            End If
            ' When the site view is not showing, ActiveSite is still empty, so the first visitor
            ' with a site supplies it for the dirty check.
            If ActiveSite Is Nothing Then
                For Each oVisitor In e
                    ActiveSite = oVisitor.Site
                    If ActiveSite IsNot Nothing Then Exit For
                Next
            End If
            ' Only this one site is checked for ISDirty and redrawn; an empty batch redraws
            ' nothing.
            If ActiveSite IsNot Nothing Then
                If ActiveSite.ISDirty Then
                    UpdateSite(ActiveSite)
                    ActiveSite.ISDirty = False
                End If
            End If
        Catch
            SystemError("MainWindow.WhosOn_VisitorBatchUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' Detail updates reach the visit detail view only when it holds this exact visitor object from
    ''' the selected site. Unlike the other visitor handlers, this one does not check which panel is
    ''' showing.
    ''' </summary>
    Private Sub WhosOn_VisitorDetailUpdated(sender As Object, e As clsVisitor) Handles WhosOn.VisitorDetailUpdated
        Try
            If SelectedSite IsNot Nothing Then
                If e.Site Is SelectedSite AndAlso SiteView.VisitListCurrent.VisitDetailView.ThisVisitor Is e Then
                    SiteView.VisitListCurrent.UpdateVisitorDetail(e)
                End If
            End If
        Catch
            SystemError("MainWindow.WhosOn_VisitorDetailUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' A removal with no site changes nothing. Otherwise the visitor leaves SiteView when its site
    ''' is the one shown, and the site list is redrawn without any ISDirty check.
    ''' </summary>
    Private Sub WhosOn_VisitorRemoved(sender As Object, e As clsVisitorRemovedInfo) Handles WhosOn.VisitorRemoved
        Try
            If e.Site IsNot Nothing Then
                If SelectedSite IsNot Nothing Then
                    If PanelChat.Content Is SiteView AndAlso SelectedSite Is e.Site Then
                        SiteView.RemoveVisitor(e.VisitorKey)
                    End If
                End If
                UpdateSite(e.Site) ' Update list of visitors
            End If

        Catch
            SystemError("MainWindow.WhosOn_VisitorRemoved", "")
        End Try
    End Sub
    ''' <summary>
    ''' Each removed visitor of the selected site is taken out of SiteView, without checking which
    ''' panel is showing. ActiveSite ends as the site of the last item that had one, and only that
    ''' site is redrawn.
    ''' </summary>
    Private Sub WhosOn_VisitorBatchRemoved(sender As Object, e As List(Of clsVisitorRemovedInfo)) Handles WhosOn.VisitorBatchRemoved
        Try
            Dim ActiveSite As clsSite = Nothing
            For Each RemovedItem In e
                If RemovedItem.Site IsNot Nothing Then
                    ActiveSite = RemovedItem.Site
                    If SelectedSite IsNot Nothing Then
                        If SelectedSite Is RemovedItem.Site Then
                            SiteView.RemoveVisitor(RemovedItem.VisitorKey)
                        End If
                    End If
                End If
            Next
            If ActiveSite Is Nothing Then
                For Each oVisitor In e
                    ActiveSite = oVisitor.Site
                    If ActiveSite IsNot Nothing Then Exit For
                Next
            End If
            If ActiveSite IsNot Nothing Then
                UpdateSite(ActiveSite)
            End If
        Catch
            SystemError("MainWindow.WhosOn_VisitorBatchRemoved", "")
        End Try
    End Sub
    ''' <summary>
    ''' Counts are reloaded and open chats refreshed. Passing False skips the tree refill inside
    ''' CannedResponsesChanged, because the editor tree is refilled directly on the next line.
    ''' TabMissedChatsVisibility is re-announced so its binding is re-evaluated after loading.
    ''' </summary>
    Private Sub WhosOn_ChatCannedResponsesReceived(sender As Object, e As EventArgs) Handles WhosOn.ChatCannedResponsesReceived
        Try
            LoadCannedCounts()
            CannedResponsesChanged(False)
            If CannedResponsesEditView IsNot Nothing Then CannedResponsesEditView.FillCannedTree()
            If OptionsView IsNot Nothing Then OptionsView.FillMyCannedResponses()
            FirePropertyChanged("TabMissedChatsVisibility")
        Catch
            SystemError("MainWindow.WhosOn_ChatCannedResponsesReceived", "")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the canned responses and the chat fields in every open chat control, then clears
    ''' the Changed flag; nothing happens while CannedResponses is Nothing. FromChatAdd defaults to
    ''' True, so callers other than the server handler also refill the editor tree.
    ''' </summary>
    Public Sub CannedResponsesChanged(Optional FromChatAdd As Boolean = True)
        Try
            If CannedResponses IsNot Nothing Then
                For Each oControl In ChatControlsList
                    oControl.RefreshCannedResponses()
                    oControl.FillChat() ' For updated fields           
                Next
                If FromChatAdd Then
                    If CannedResponsesEditView IsNot Nothing Then CannedResponsesEditView.FillCannedTree() 'Fill combo boxes in canned tree editor window
                End If
                CannedResponses.Changed = False
            End If
        Catch
            SystemError("MainWindow.CannedResponsesChanged", "")
        End Try
    End Sub

    ''' <summary>
    ''' Pushes a change in uploaded files to each open chat control's file list, to the files view
    ''' and to the attachments combo in the canned response editor. The editor step is also public
    ''' and can be called on its own.
    ''' </summary>
    Private Sub UploadedFilesChanged()
        Try
            If ChatControlsList IsNot Nothing Then
                For Each oControl In ChatControlsList
                    oControl.FillFiles()
                Next
            End If
            If FilesView IsNot Nothing Then FilesView.Update()
            UpdateFilesChangedForCannedResponsesEditor()
        Catch
            SystemError("MainWindow.UploadedFilesChanged", "")
        End Try
    End Sub

    Public Sub UpdateFilesChangedForCannedResponsesEditor()
        Try
            If CannedResponsesEditView IsNot Nothing Then CannedResponsesEditView.FillAttachmentsCombo()
        Catch
            SystemError("MainWindow.UpdateFilesChangedForCannedResponsesEditor", "")
        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next stops an error raised while reporting this error from escaping the
    ''' event.
    ''' </summary>
    Private Sub WhosOn_RunTimeError(sender As Object, e As String) Handles WhosOn.RunTimeError
        On Error Resume Next
        SystemError("WhosOnClientcore", e)
    End Sub

    ''' <summary>
    ''' Server status and log events only reach ServerStatusView while it exists.
    ''' </summary>
    Private Sub WhosOn_ServerStatusReceived(sender As Object, e As EventArgs) Handles WhosOn.ServerStatusReceived
        Try
            If ServerStatusView IsNot Nothing Then
                ServerStatusView.Update()
            End If
        Catch
            SystemError("MainWindow.WhosOn_ServerStatusReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' The initial log passes True to AddToLog, while later log lines pass False.
    ''' </summary>
    Private Sub WhosOn_ServerLogInitialReceived(sender As Object, e As String) Handles WhosOn.ServerLogInitialReceived
        Try
            If ServerStatusView IsNot Nothing Then
                ServerStatusView.AddToLog(e, True)
            End If
        Catch
            SystemError("Mainwindow.WhosOn_ServerLogIntialReceived", "")
        End Try
    End Sub
    Private Sub WhosOn_ServerLogReceived(sender As Object, e As String) Handles WhosOn.ServerLogReceived
        Try
            If ServerStatusView IsNot Nothing Then
                ServerStatusView.AddToLog(e, False)
            End If
        Catch
            SystemError("MainWindow.WhosOn_ServerLogReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' With KeepRunningOnClose set, a logged-in window with no installed update pending is hidden
    ''' from the screen and the taskbar instead of closing. Otherwise, while connected, pending
    ''' wrap-ups block the close entirely, and active chats prompt the user to leave them. Declining
    ''' that prompt still shuts down, just without leaving the chats.
    ''' </summary>
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs) Handles btnWindowClose.Click
        Try
            If My.Settings.KeepRunningOnClose And IsLoggedIn And Not UpdateInstalled Then
                Me.ShowInTaskbar = False
                Me.Visibility = Visibility.Hidden
                HideFollowWindow()
            Else
                If WhosOn IsNot Nothing AndAlso WhosOn.IsConnected Then
                    If WhosOn.ChattingVisitors.SomeWaitingForWrapUp Or WhosOn.ClosedChats.SomeWaitingForWrapUp Then
                        ' The dialog's answer is ignored: the method returns either way, so the
                        ' window stays open until the wrap-ups are done.
                        AskForConfirmation(TextString("lblLogout", "Logout", "", "", ""), TextString("txtOptionsCannotLogoutWrapup", "You need to complete one or more chat wrapups before logging out.", "", "", ""), False)
                        Exit Sub
                    End If
                    ' CountMyActiveChats must be above zero for the prompt to appear; with no
                    ' active chats, shutdown goes ahead directly.
                    If WhosOn.ChattingVisitors.CountMyActiveChats > 0 Then
                        If AskForConfirmation(TextString("lblLogout", "Logout", "", "", ""), TextString("txtOptionsCannotLogout", "You have active chat sessions. Do you want to close these before logging out?.", "", "", ""), True) Then
                            WhosOn.LeaveAllChats(True)
                        End If
                    End If
                End If
                ShutDown()
            End If
        Catch
            ' A failure anywhere in the checks still ends in ShutDown, so the close button always
            ' ends the application.
            ShutDown()
        End Try
    End Sub

    ''' <summary>
    ''' A left double-click toggles maximize. WindowStateChanged follows so the bound button glyph,
    ''' tooltip and border width refresh.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                WindowPosition.ToggleMaximize()
                WindowStateChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Dragging a maximized window restores it to normal size under the cursor, but only once it
    ''' has been maximized for more than one second. A window that is not maximized closes the
    ''' status menu and is dragged with DragMove.
    ''' </summary>
    Private Sub TitleBar_MouseMove(sender As Object, e As MouseEventArgs) Handles TitleBar.MouseMove
        Try
            If e.LeftButton = MouseButtonState.Pressed Then
                If WindowPosition IsNot Nothing AndAlso WindowPosition.State = WindowState.Maximized Then
                    If WindowPosition.MaximizedForSeconds > 1 Then ' Avoid resizing bug
                        ' The mouse position is converted to screen coordinates so the restored
                        ' window can be placed at the cursor.
                        WindowPosition.RestoreToNormalAtMouse(Me.PointToScreen(e.GetPosition(Me)))
                        WindowStateChanged()
                    End If
                Else
                    HideStatusMenu()
                    DragMove()
                End If
            End If
        Catch
            'Sometimes received before the left button is released after maximizing windows
        End Try
    End Sub

    ''' <summary>
    ''' Once the button is released after a drag, WindowPosition recomputes its scale factor; errors
    ''' are ignored.
    ''' </summary>
    Private Sub TitleBar_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles TitleBar.MouseUp
        Try
            If WindowPosition IsNot Nothing Then
                WindowPosition.UpdateScaleFactorAfterDrag()
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Like the double-click, this toggles through WindowPosition and then refreshes the
    ''' state-dependent bindings.
    ''' </summary>
    Private Sub btnWindowMaximize_Click(sender As Object, e As RoutedEventArgs) Handles btnWindowMaximize.Click
        On Error Resume Next
        WindowPosition.ToggleMaximize()
        WindowStateChanged()
    End Sub
    ''' <summary>
    ''' Minimizing also closes the connecting popup and hides the follow window.
    ''' </summary>
    Private Sub btnWindowMinimize_Click(sender As Object, e As RoutedEventArgs) Handles btnWindowMinimize.Click
        On Error Resume Next
        WindowPosition.State = WindowState.Minimized
        PopupConnecting.IsOpen = False
        HideFollowWindow()
    End Sub
    ''' <summary>
    ''' State changes made outside the title bar buttons are recorded in
    ''' WindowPosition.SystemStateChange before the bound properties are refreshed.
    ''' </summary>
    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        Try
            If WindowPosition IsNot Nothing Then
                WindowPosition.SystemStateChange = Me.WindowState
                WindowStateChanged()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Raises change notifications for each bound property that depends on window state. Each
    ''' string must match a property name exactly, or its binding will not refresh.
    ''' </summary>
    Private Sub WindowStateChanged()
        On Error Resume Next
        FirePropertyChanged("MaximizeButtonContent")
        FirePropertyChanged("MaximizeButtonToolTip")
        FirePropertyChanged("ResizeBorderWidth")
        FirePropertyChanged("MainWindowMargin")
        FirePropertyChanged("SystemTrayToolTip")
    End Sub

    ''' <summary>
    ''' Returns a single character built from a hexadecimal code point, one value for the maximized
    ''' state and another otherwise. The error fallback uses the non-maximized value.
    ''' </summary>
    Public ReadOnly Property MaximizeButtonContent() As String
        Get
            Try
                If WindowPosition IsNot Nothing AndAlso WindowPosition.State = WindowState.Maximized Then
                    Return ChrW(Convert.ToInt32("f2d2", 16))
                Else
                    Return ChrW(Convert.ToInt32("f2d0", 16))
                End If
            Catch
                Return ChrW(Convert.ToInt32("f2d0", 16))
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The tooltip follows the same state test as the button content, so the two always describe
    ''' the same action.
    ''' </summary>
    Public ReadOnly Property MaximizeButtonToolTip() As String
        Get
            Try
                If WindowPosition IsNot Nothing AndAlso WindowPosition.State = WindowState.Maximized Then
                    Return "Restore Down"
                Else
                    Return "Maximize"
                End If
            Catch
                Return "Maximize"
            End Try
        End Get
    End Property



    ''' <summary>
    ''' On resize, the list view is laid out again when panes are active, and the window state is
    ''' saved; errors are ignored.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        On Error Resume Next
        If PanesActive Then ShowListView(True)

        If WindowPosition IsNot Nothing Then
            WindowPosition.SaveWindowState()
        End If
    End Sub
    Private Sub MainWindow_DpiChanged(sender As Object, e As DpiChangedEventArgs) Handles Me.DpiChanged
        On Error Resume Next
        If WindowPosition IsNot Nothing Then
            WindowPosition.DpiChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' A maximized window gets a zero resize border, and otherwise five units on each side. Before
    ''' WindowPosition exists, the normal width applies.
    ''' </summary>
    Public ReadOnly Property ResizeBorderWidth() As Thickness
        Get
            If WindowPosition IsNot Nothing Then
                If WindowPosition.State = WindowState.Maximized Then
                    Return New Thickness(0)
                Else
                    Return New Thickness(5)
                End If
            Else
                Return New Thickness(5)
            End If
        End Get
    End Property
    Public ReadOnly Property MainWindowMargin() As Thickness
        Get
            Return New Thickness(0)
            'Changing the window's margin does not have any effect - margins are automatically created around the window when it is restored to normal - don't know how to suppress these, to get the effect I want -  added left and top bar borders to give a margin for the window shadow
        End Get
    End Property
    Public ReadOnly Property MainWindowBackground As SolidColorBrush
        Get
            Return MyTheme.MainWindowBackground
        End Get
    End Property

    ''' <summary>
    ''' Selection changes are ignored while loading. Picking TabStatus does not switch content: it
    ''' toggles the status canvas, unchecks the settings and feedback buttons, and returns before
    ''' CurrentTab changes.
    ''' </summary>
    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Tabs.SelectionChanged
        Try
            If WhileLoading Then Exit Sub
            Dim oTab As TabItem = Tabs.SelectedItem
            If oTab Is Nothing Then
                CurrentTab = ""
            Else
                If oTab.Name = "TabStatus" Then
                    If CanvasStatus.Visibility = Visibility.Collapsed Then
                        CanvasStatus.Visibility = Visibility.Visible
                    Else
                        CanvasStatus.Visibility = Visibility.Hidden
                    End If

                    btnSettings.IsChecked = False
                    btnFeedback.IsChecked = False

                    ' Records that the status popup is open when the toggle has just shown it.
                    If CanvasStatus.Visibility = Visibility.Visible Then blnStatusPopupOpen = True
                    Exit Sub
                End If

                CurrentTab = oTab.Name

                If CanvasStatus.Visibility = Visibility.Visible Then HideStatusMenu()


                Select Case CurrentTab
                    Case "TabChats"
                        ' On the chats tab, an operator chat or a closed chat cannot stay
                        ' selected, so an operator chat is first remembered in
                        ' LastSelectedOperatorChat. The selection then falls back to
                        ' LastSelectedChat if it is still present, and otherwise to the first
                        ' visitor chat where TalkingToMe is set.
                        If SelectedChat IsNot Nothing AndAlso SelectedChat.IsOtherOperator Then LastSelectedOperatorChat = SelectedChat
                        If SelectedChat IsNot Nothing AndAlso (SelectedChat.IsOtherOperator Or SelectedChat.Chat.IsClosed) Then SelectedChat = Nothing
                        If SelectedChat Is Nothing Then
                            If LastSelectedChat IsNot Nothing Then
                                ' The loop confirms by reference that the remembered chat is still
                                ' among the chatting visitors before selecting it again.
                                For Each oVisitor In WhosOn.ChattingVisitors.Dictionary
                                    If oVisitor.Value Is LastSelectedChat Then
                                        SelectedChat = oVisitor.Value
                                        Exit For
                                    End If
                                Next
                            End If
                            If SelectedChat Is Nothing Then
                                For Each oVisitor In WhosOn.ChattingVisitors.Dictionary
                                    If oVisitor.Value.IsOtherOperator = False And oVisitor.Value.TalkingToMe Then
                                        SelectedChat = oVisitor.Value
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        UpdateChattingVisitors(Nothing)
                    Case "TabTeam"
                        ' The team tab mirrors the chats tab. A visitor chat is remembered in
                        ' LastSelectedChat and cleared, then the last operator chat or the first
                        ' operator chat found is selected. SelectedOperator is then looked up from
                        ' that chat's connection.
                        If SelectedChat IsNot Nothing AndAlso SelectedChat.IsOtherOperator = False Then LastSelectedChat = SelectedChat
                        If SelectedChat IsNot Nothing AndAlso SelectedChat.IsOtherOperator = False Then SelectedChat = Nothing
                        If SelectedChat Is Nothing Then
                            If LastSelectedOperatorChat IsNot Nothing Then
                                For Each oVisitor In WhosOn.ChattingVisitors.Dictionary
                                    If oVisitor.Value Is LastSelectedOperatorChat Then
                                        SelectedChat = oVisitor.Value
                                        Exit For
                                    End If
                                Next
                            End If
                            If SelectedChat Is Nothing Then
                                For Each oVisitor In WhosOn.ChattingVisitors.Dictionary
                                    If oVisitor.Value.IsOtherOperator Then
                                        SelectedChat = oVisitor.Value
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        If SelectedChat IsNot Nothing Then
                            SelectedOperator = WhosOn.ConnectedUsers.ConnectedUserFromConnection(SelectedChat.Connection)
                        End If
                        UpdateOperators()

                    Case "TabClosed"
                        If SelectedChat IsNot Nothing AndAlso SelectedChat.Chat.IsClosed = False Then    ' It has probably been reopened
                            SelectedChat = Nothing
                        End If
                    Case "TabSites"
                        If SelectedSite IsNot Nothing Then
                            ShowSitePane()
                        End If
                    Case "TabSettings"
                        SettingsMenu.SelectFirstItem()
                    Case "TabSupervisor"
                        ' The flag means this request is attempted at most once here. It is only
                        ' sent if fewer than ten chats exist at that moment, and the flag is set
                        ' even when the request is not sent.
                        If blnMonitorAllPrevChatsGot = False Then
                            blnMonitorAllPrevChatsGot = True
                            If WhosOn.ChattingVisitors.Count < 10 Then WhosOn.GetAllCurrentPreviousChats()
                        End If

                End Select

                ' Leaving the sites tab stops the site view's timer for today's stats.
                If CurrentTab <> "TabSites" Then
                    If SiteView IsNot Nothing Then SiteView.StopTodaysStatsTimer()
                End If
                btnSettings.IsChecked = False
                btnFeedback.IsChecked = False
                ' Every real tab switch unchecks the settings and feedback buttons before showing
                ' the tab's content.
                ShowTabContent()
            End If
        Catch
            SystemError("MainWindow.Tab.SelectionChanged", "")
        End Try
    End Sub
    ''' <summary>
    ''' Moves the selection to the next or previous chat of mine on the current tab and returns True
    ''' if it moved. On the chats tab it needs at least two active chats: with one,
    ''' CountMyActiveChats is 1 and it returns False without moving. Otherwise it selects whatever
    ''' NextMyChattingVisitor or PreviousMyChattingVisitor returns relative to SelectedChat.
    ''' </summary>
    Private Function SelectNextActiveChat(Optional Previous As Boolean = False) As Boolean
        Try
            If WhosOn Is Nothing Then Return False
            If TabChats.IsSelected Then
                If WhosOn.ChattingVisitors.CountMyActiveChats <= 1 Then Return False
                Dim oVisitor As clsChattingVisitor
                If Previous Then
                    oVisitor = WhosOn.ChattingVisitors.PreviousMyChattingVisitor(SelectedChat)
                Else
                    oVisitor = WhosOn.ChattingVisitors.NextMyChattingVisitor(SelectedChat)
                End If
                If oVisitor IsNot Nothing Then
                    ChatClicked(oVisitor.ChatUID) ' Select the chat
                    UpdateChattingVisitors(Nothing)
                    Return True
                End If
            End If
            ' The team branch has no count check, so it only returns False when the lookup gives
            ' Nothing.
            If TabTeam.IsSelected Then
                Dim oOperator As clsChattingVisitor
                If Previous Then
                    oOperator = WhosOn.ChattingVisitors.PreviousMyChattingOperator(SelectedChat)
                Else
                    oOperator = WhosOn.ChattingVisitors.NextMyChattingOperator(SelectedChat)
                End If
                If oOperator IsNot Nothing Then
                    OperatorClicked(oOperator.Connection)
                    UpdateOperators()
                    Return True
                End If
            End If
            Return False
        Catch
            SystemError("MainWindow.SelectNextActiveChat", "")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The settings and feedback buttons open their panels, and failures are reported under the
    ''' button's name.
    ''' </summary>
    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click
        Try
            ShowSettings()
        Catch
            SystemError("MainWindow.btnSettings", "")
        End Try
    End Sub
    Private Sub btnFeedback_Click(sender As Object, e As RoutedEventArgs) Handles btnFeedback.Click
        Try
            ShowFeedback()
        Catch
            SystemError("MainWindow.btnFeedback", "")
        End Try
    End Sub

End Class
