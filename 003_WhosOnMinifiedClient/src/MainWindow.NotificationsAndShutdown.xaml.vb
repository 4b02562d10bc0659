' Drives the main window's taskbar overlay, popup notifications, the shared logout and application
' shutdown paths, and the timers that run after login. Notifications open a Notification window
' whose click comes back through NotificationClicked, which parses a "TYPE: id" string and routes
' it to a chat, an operator or a missed chat. Logout and ShutDown both save canned-response counts
' and suggestions, stop timers, disconnect and release the list views; Logout then shows the login
' screen, while ShutDown also persists settings and ends the application. Logout resets the
' once-per-login flags so that the next AfterLoginTimer tick repeats the start-up handling.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Markup
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Charts
Imports LiveCharts
Imports Microsoft.Web.WebView2.Core
Imports Parkersoft.WhosOn.Office365
Imports WhosOnClientCore
Imports WhosOnClientCore.clsEventNotification
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Microsoft.Win32
Imports WhosOnClientCore.clsServer

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Taskbar icon and tooltip"
    ''' <summary>
    ''' Builds a new TaskbarItemInfo on each call and replaces the window's one. Colour priority is
    ''' any chat waiting for me first (with the waiting count drawn in white over the circle), then
    ''' my current status, and Online for an unknown status. When not logged in, no overlay is drawn
    ''' and only the description and progress are set.
    ''' </summary>
    Private Sub TaskBarOverlay()
        Try
            Dim intWaiting = WhosOn.ChattingVisitors.CountWaitingForMe
            Dim b As Brush
            Dim grp As New DrawingGroup()
            Dim r As DrawingContext = grp.Open()
            Dim t As New System.Windows.Shell.TaskbarItemInfo()
            If t IsNot Nothing Then
                If IsLoggedIn Then
                    If intWaiting > 0 Then
                        b = MyTheme.ChattingVisitorBorderNotChatting60
                    Else
                        Select Case WhosOn.MyConnectedUser.MyStatus
                            Case opStatus.Online
                                b = MyTheme.MyStatusOnline
                            Case opStatus.Busy
                                b = MyTheme.MyStatusBusy
                            Case opStatus.BeRightBack
                                b = MyTheme.MyStatusBeRightBack
                            Case opStatus.Away
                                b = MyTheme.MyStatusAway
                            Case Else
                                b = MyTheme.MyStatusOnline
                        End Select
                    End If
                    r.DrawEllipse(b, New Pen(b, 1), New Point(8.0, 8.0), 12.0, 12.0)
                    If intWaiting > 0 Then
                        r.DrawText(New FormattedText(intWaiting.ToString, System.Threading.Thread.CurrentThread.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 12, Brushes.White, WindowPosition.PixelsPerDip), New Point(5.0, 0.0))
                    End If
                    r.Close()
                    Dim ico As New DrawingImage(grp)
                    ico.Freeze()
                    t.Overlay = ico
                End If
                ' Waiting chats take over the description and put the taskbar button into
                ' indeterminate progress; otherwise it shows my status text.
                If intWaiting > 0 Then
                    t.Description = Globals.TextString("txtChatsWaiting", "%VALUE% Chats Waiting", intWaiting.ToString)
                    t.ProgressState = System.Windows.Shell.TaskbarItemProgressState.Indeterminate
                Else
                    t.Description = WhosOn.MyConnectedUser.MyStatusText
                    t.ProgressValue = 0
                End If
                Me.TaskbarItemInfo = t
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Draws a smaller circle in the Away colour as the overlay and sets the not-connected text,
    ''' whatever the login state is.
    ''' </summary>
    Private Sub TaskBarOverlayNotConnected()
        Try
            If WhosOn Is Nothing = False Then
                Dim conn = WhosOn.IsConnected
            End If
            Dim b As Brush
            Dim grp As New DrawingGroup()
            Dim r As DrawingContext = grp.Open()
            Dim t As New System.Windows.Shell.TaskbarItemInfo()
            If t Is Nothing = False Then
                b = MyTheme.MyStatusAway
                r.DrawEllipse(b, New Pen(b, 1), New Point(8.0, 8.0), 8.0, 8.0)
                r.Close()
                Dim ico As New DrawingImage(grp)
                ico.Freeze()
                t.Overlay = ico
            End If
            t.Description = TextStrings.NotConnected
            t.ProgressValue = 0
            Me.TaskbarItemInfo = t
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Each popup category is gated by its own setting: chat warnings for Queued, Chat and Prompt;
    ''' visitor notifications for NotStated (the default); the general setting for every other type.
    ''' </summary>
    Private Sub ShowNotification(Heading As String, Message As String, ClickID As String, Optional NotificationType As clsEventNotification.ePopupType = clsEventNotification.ePopupType.NotStated)
        Try
            If NotificationType = clsEventNotification.ePopupType.Queued Or
                NotificationType = clsEventNotification.ePopupType.Chat Or
                NotificationType = clsEventNotification.ePopupType.Prompt Then
                If ShowNotificationsChatWarning = False Then Exit Sub
            ElseIf NotificationType = clsEventNotification.ePopupType.NotStated Then
                If ShowNotificationsVisitors = False Then Exit Sub
            Else
                If ShowNotifications = False Then Exit Sub
            End If

            ' New-visitor popups have their own cap. A popup is skipped, not queued, once
            ' Globals.NotificationsActive reaches the cap, so with a cap of 3 and 3 already open
            ' the fourth is dropped.
            Dim Max = Globals.NotificationsMax
            If NotificationType = clsEventNotification.ePopupType.NotStated Then
                Max = Globals.NotificationsMaxNewVisitors
            End If

            If Globals.NotificationsActive < Max Then
                Dim NoteWindow = New Notification(Me, WindowPosition) With {
                    .Heading = Heading,
                    .Message = Message,
                    .ActionID = ClickID,
                    .PopupType = NotificationType
                }
                NoteWindow.Show()
            End If
        Catch
            Globals.SystemError("MainWindow.ShowNotification")
        End Try
    End Sub

    ''' <summary>
    ''' Called when a notification is clicked. It restores and focuses the window if it is minimised
    ''' or hidden, then acts on the action ID. Nothing happens if the window is not loaded yet.
    ''' </summary>
    Public Sub NotificationClicked(ByVal ActionID As String)
        Try
            If Me.IsLoaded = False Then Exit Sub

            If Me.WindowState = WindowState.Minimized Or Me.Visibility <> Visibility.Visible Then
                Me.WindowState = WindowState.Normal
                Me.Visibility = Visibility.Visible
                Me.Focus()
            End If

            If ActionID.Length > 0 Then
                Dim strIDType As String = ""
                ' The prefix before the colon picks the action, and two characters are dropped
                ' after it (the colon and the character after it). For example "Chat: ^15" gives
                ' type "CHAT" and remaining ID "^15". An ID with no colon, or with the colon
                ' first, leaves the type empty, so no case matches and nothing happens.
                Dim lngPos As Integer = ActionID.IndexOf(":")
                If lngPos > 0 Then
                    strIDType = Mid(ActionID, 1, lngPos).ToUpper.Trim
                    ActionID = Mid(ActionID, lngPos + 2)
                End If

                Select Case strIDType
                    Case "CHAT", "MONITOR"
                        Dim IDType As clsChattingVisitor.eChatType = clsChattingVisitor.eChatType.ChatWithMe
                        ' A leading "^" marks a monitored chat: "^15" becomes Monitoring with ID
                        ' "15".
                        If Mid(ActionID, 1, 1) = "^" Then
                            IDType = clsChattingVisitor.eChatType.Monitoring
                            ActionID = Mid(ActionID, 2)
                        End If

                        Dim lngID As Integer
                        Try
                            ' A non-numeric ID for a normal chat is treated as a chat UID and
                            ' resolved to its connection number. Numeric IDs, and every monitoring
                            ' ID, are converted directly. A conversion failure or an unknown UID
                            ' leaves the ID at 0, which skips all handling below.
                            If IsNumeric(ActionID) = False And IDType <> clsChattingVisitor.eChatType.Monitoring Then
                                Dim chat = WhosOn.ChattingVisitors.ChattingVisitorFromChatUID(ActionID)
                                If chat IsNot Nothing Then
                                    lngID = chat.Connection
                                End If
                            Else
                                lngID = CInt(ActionID)
                            End If
                        Catch
                            lngID = 0
                        End Try

                        If lngID > 0 Then
                            Dim chat As clsChattingVisitor

                            If IDType <> clsChattingVisitor.eChatType.Monitoring Then
                                chat = WhosOn.ChattingVisitors.ActiveChatFromConnection(lngID)
                            Else
                                ' Monitored chats are keyed in the collection by "^" plus the
                                ' connection number, matching the prefix parsed above.
                                chat = WhosOn.ChattingVisitors.Item("^" & lngID.ToString)
                            End If

                            If chat Is Nothing = False Then
                                ' A chat belonging to another operator selects that operator in
                                ' the team list instead of opening the chat. Otherwise a CHAT
                                ' action opens the chat only if it is unassigned, mine, or
                                ' monitored by me, and a MONITOR action opens it only if
                                ' CanMonitor allows.
                                If chat.IsOtherOperator = False Then
                                    If strIDType <> "MONITOR" Then
                                        If chat.TalkingToConnection = 0 Or chat.TalkingToMe = True Or chat.MonitoredByMe = True Then
                                            ChatClicked(chat.ChatUID)
                                        End If
                                    Else
                                        If chat.CanMonitor Then
                                            ChatClicked(chat.ChatUID)
                                        End If
                                    End If
                                Else
                                    Globals.SelectedOperator = WhosOn.ConnectedUsers.ConnectedUserFromConnection(lngID)
                                    OperatorsListView.Update()
                                    OperatorClicked(lngID)
                                End If
                            End If
                        End If
                    Case "MISSED"
                        MissedChatClicked(ActionID)
                End Select

            End If
        Catch
            Globals.SystemError("MainWindow.NotificationClicked")
        End Try
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for bindings on this window; errors from handlers are swallowed.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' User-initiated close routes into ShutDown once. IsShuttingDown stops the Closing event
    ''' raised by Application.Shutdown at the end of ShutDown from running it again.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        On Error Resume Next
        If IsShuttingDown = False Then
            blnShutDownFromWindow = True
            ShutDown()
        End If
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each step run even if an earlier one fails, so settings are still
    ''' saved after a failed disconnect. IsShuttingDown is set first so the Closing handler does not
    ''' re-enter.
    ''' </summary>
    Public Sub ShutDown()
        On Error Resume Next
        IsShuttingDown = True

        If AfterLoginTimer IsNot Nothing Then
            AfterLoginTimer.Stop()
        End If
        If AutoAwayTimer IsNot Nothing Then
            AutoAwayTimer.Stop()
        End If
        If UpdateTimer IsNot Nothing Then
            UpdateTimer.Stop()
        End If
        If ListViewHideTimer IsNot Nothing Then
            ListViewHideTimer.Stop()
        End If
        If AutoLogoutTimer IsNot Nothing Then
            AutoLogoutTimer.Stop()
        End If
        ' Timers are stopped before the views are released so their tick handlers do not fire
        ' against views that are being set to Nothing.
        PopupConnecting.IsOpen = False

        If WhosOn IsNot Nothing Then
            SaveOperators()
            SaveCannedCounts()
            SaveSuggestions()
            If WhosOn.MyConnectedUser IsNot Nothing Then
                ' For users who must always enter a password, the stored encrypted password is
                ' cleared and auto-login is turned off before settings are saved below.
                If WhosOn.MyConnectedUser.AlwaysAskForPassword = True Then
                    My.Settings.LastPasswordEncrypted = ""
                    My.Settings.AutoLogin = False
                End If
            End If
            If WhosOn.IsConnected Then
                WhosOn.Disconnect(True)
            End If
        End If

        ChattingVisitorsListView = Nothing
        ClosedChatsListView = Nothing
        MissedChatsListView = Nothing
        OperatorsListView = Nothing
        SitesListView = Nothing
        CannedResponsesEditView = Nothing
        SettingsMenu = Nothing
        OptionsView = Nothing
        FilesView = Nothing
        SupervisorView = Nothing
        FeedbackView = Nothing
        SiteView = Nothing
        LoginView = Nothing

        CloseAllChatViews()

        IsLoggedIn = False

        If WindowPosition Is Nothing = False Then
            ' The window state is saved only when shutdown did not start from closing the window;
            ' WindowPosition.Save runs in both cases.
            If blnShutDownFromWindow = False Then
                WindowPosition.SaveWindowState()
            End If
            WindowPosition.Save()
        End If
        My.Settings.ChatTextBoxHeight = Globals.ChatTextboxHeight
        My.Settings.MissedChatTextBoxHeight = Globals.MissedChatTextboxHeight
        My.Settings.CannedResponsesWidth = Globals.CannedResponsesDefaultWidth
        My.Settings.UpgradeRequired = False
        My.Settings.SiteSortOrder = Globals.SiteSortOrder
        My.Settings.ShowOperatorsForTransferOnlyOnline = Globals.ShowOperatorsForTransferOnlyOnline
        My.Settings.ShowAllSkillsForTransfer = Globals.ShowAllSkillsForTransfer
        My.Settings.Save()

        ' Settings are written before the connection object is released and the application exits.
        ' OnExplicitShutdown makes the Shutdown call the only thing that ends the application.
        WhosOn = Nothing
        System.Windows.Application.Current.ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown
        System.Windows.Application.Current.Shutdown()
    End Sub

#Region "Canned Counts"
    ''' <summary>
    ''' Keeps sent counts for several servers in one setting, formatted as
    ''' "&lt;server&gt;data&lt;/server&gt;|" per server. For example, with a stored value of
    ''' "&lt;a&gt;1&lt;/a&gt;|&lt;b&gt;2&lt;/b&gt;|" and current server b, the loop keeps
    ''' "&lt;a&gt;1&lt;/a&gt;|" and then appends "&lt;b&gt;new&lt;/b&gt;|". Entries that do not
    ''' start with "&lt;" are dropped. It writes only when SentCountsChanged is set.
    ''' </summary>
    Private Sub SaveCannedCounts()
        Try
            If CannedResponses Is Nothing = False Then
                If CannedResponses.SentCountsChanged = True Then
                    Dim strCounts = My.Settings.CannedResponsesSentCount
                    Dim strStartTag = "<" & Globals.WhosOnServer & ">"
                    Dim strEndTag = "</" & Globals.WhosOnServer & ">"
                    If strCounts.Length > 0 Then
                        Dim lst = New List(Of String)
                        lst = strCounts.Split(New Char() {"|"c}).ToList
                        strCounts = ""
                        For Each strItem In lst
                            If strItem.Length > 0 AndAlso Mid(strItem, 1, 1) = "<" Then
                                If Mid(strItem, 1, strStartTag.Length) <> strStartTag Then
                                    strCounts = strCounts & strItem & "|"
                                End If
                            End If
                        Next
                        strCounts = strCounts & strStartTag & CannedResponses.SentCountData & strEndTag & "|"
                    Else
                        ' With no stored value the first entry is written without a trailing "|".
                        ' The split above ignores the resulting empty or missing piece either way.
                        strCounts = strStartTag & CannedResponses.SentCountData & strEndTag
                    End If
                    My.Settings.CannedResponsesSentCount = strCounts
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Passes the stored string and the server name to Globals.ExtractTag and applies the result
    ''' only when it is non-empty, so a server with no saved section keeps its current counts.
    ''' </summary>
    Private Sub LoadCannedCounts()
        Try
            If CannedResponses Is Nothing = False Then
                Dim strCounts = My.Settings.CannedResponsesSentCount
                If strCounts.Length > 0 Then
                    strCounts = Globals.ExtractTag(strCounts, WhosOnServer)
                    If strCounts.Length > 0 Then
                        CannedResponses.SentCountData = strCounts
                    End If
                End If
            End If
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns True when nothing needed writing as well; False only when the write throws, which is
    ''' also reported.
    ''' </summary>
    Private Function SaveSuggestions() As Boolean
        Try
            If WhosOn Is Nothing = False AndAlso WhosOn.ChatSuggestions Is Nothing = False AndAlso WhosOn.ChatSuggestions.Changed Then
                IsolatedStorage.WriteText("suggestions.enc", WhosOn.ChatSuggestions.Storage)
            End If
            Return True
        Catch
            Globals.SystemError("MainWindow.SaveSuggestions")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Operators are cached only when they are set to be shown while offline; False means nothing
    ''' was written.
    ''' </summary>
    Private Function SaveOperators() As Boolean
        Try
            If OperatorsListView IsNot Nothing And Globals.ShowOperatorsWhenOffline = True Then
                IsolatedStorage.WriteText(OperatorsListView.OperatorsXMLFileName, OperatorsListView.OperatorsXML)
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' False covers a missing list view, a missing file and a read error alike.
    ''' </summary>
    Private Function LoadOperators() As Boolean
        Try
            If OperatorsListView IsNot Nothing Then
                If IsolatedStorage.FileExists(OperatorsListView.OperatorsXMLFileName) Then
                    OperatorsListView.OperatorsXML = IsolatedStorage.ReadText(OperatorsListView.OperatorsXMLFileName)
                    Return True
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the file without checking that it exists; a read failure is reported and returns
    ''' False.
    ''' </summary>
    Private Function LoadSuggestions() As Boolean
        Try
            If WhosOn Is Nothing Then Return False
            If WhosOn.ChatSuggestions Is Nothing Then Return False
            WhosOn.ChatSuggestions.Storage = IsolatedStorage.ReadText("suggestions.enc")
            Return True
        Catch
            Globals.SystemError("MainWindow.LoadSuggestions")
            Return False
        End Try
    End Function

#Region "Logout"
    ''' <summary>
    ''' AutoLogout is True when called from the idle timers. Manual logouts are refused while any
    ''' chat, open or closed, still needs a required wrap-up; automatic ones skip these checks.
    ''' </summary>
    Public Sub Logout(Optional AutoLogout As Boolean = False)
        Try
            RefreshCannedResponsesTimer.Stop()
            If WhosOn IsNot Nothing Then
                If WhosOn.IsConnected Then
                    If AutoLogout = False Then
                        For Each vKeyVal In WhosOn.ChattingVisitors.Dictionary
                            Dim v = vKeyVal.Value
                            If v.Chat.WrapUp.Done = False And v.Chat.WrapUp.Required = True Then
                                AskForConfirmation(Globals.TextString("lblLogout", "Logout"), Globals.TextString("txtOptionsCannotLogoutWrapup", "You need to complete one or more chat wrapups before logging out."), False)
                                Exit Sub
                            End If
                        Next

                        For Each vKeyVal In WhosOn.ClosedChats.Dictionary
                            Dim v = vKeyVal.Value
                            If v.Chat.WrapUp.Done = False And v.Chat.WrapUp.Required = True Then
                                AskForConfirmation(Globals.TextString("lblLogout", "Logout"), Globals.TextString("txtOptionsCannotLogoutWrapup", "You need to complete one or more chat wrapups before logging out."), False)
                                Exit Sub
                            End If
                        Next

                        'Just in case!
                        If WhosOn.ChattingVisitors.SomeWaitingForWrapUp Or WhosOn.ClosedChats.SomeWaitingForWrapUp Then
                            AskForConfirmation(Globals.TextString("lblLogout", "Logout"), Globals.TextString("txtOptionsCannotLogoutWrapup", "You need to complete one or more chat wrapups before logging out."), False)
                            Exit Sub
                        End If
                    End If

                    ' Active chats are left without asking on auto logout. On a manual logout the
                    ' user is asked, but declining does not cancel the logout: the disconnect
                    ' below still runs.
                    If WhosOn.ChattingVisitors.CountMyActiveChats > 0 Then
                        If AutoLogout = True Then
                            WhosOn.LeaveAllChats(True)
                        Else
                            If AskForConfirmation(Globals.TextString("lblLogout", "Logout"), Globals.TextString("txtOptionsCannotLogout", "You have active chat sessions. Do you want to close these before logging out?."), True) Then
                                WhosOn.LeaveAllChats(True)
                            End If
                        End If
                    End If
                End If
            End If
            blnManualLogout = True

            If CloseChatWindowTimer IsNot Nothing Then
                CloseChatWindowTimer.Stop()
            End If

            ' Unlike ShutDown, only the stored password is cleared here; auto-login and the
            ' operators cache are left as they are.
            If WhosOn IsNot Nothing Then
                SaveCannedCounts()
                SaveSuggestions()
                If WhosOn.MyConnectedUser IsNot Nothing Then
                    If WhosOn.MyConnectedUser.AlwaysAskForPassword = True Then
                        My.Settings.LastPasswordEncrypted = ""
                    End If
                End If

                If WhosOn.IsConnected Then
                    WhosOn.Disconnect(False)
                End If
            End If
            If AutoLogout = False Then
                WindowPosition.SaveWindowState()
            End If
            ' The in-memory password is kept after an automatic logout and cleared after a manual
            ' one.
            If AutoLogout = False Then WhosOnPass = String.Empty
            PopupConnecting.IsOpen = False
            HideFollowWindow()
            CloseAllChatViews()
            SelectedSite = Nothing
            SelectedChat = Nothing
            SelectedMissedChat = Nothing
            SelectedOperator = Nothing
            ChattingVisitorsListView = Nothing
            MissedChatsListView = Nothing
            ClosedChatsListView = Nothing
            OperatorsListView = Nothing
            SitesListView = Nothing
            SiteView = Nothing
            SettingsMenu = Nothing
            SupervisorView = Nothing
            If AfterLoginTimer IsNot Nothing Then AfterLoginTimer.Stop()
            If AutoAwayTimer IsNot Nothing Then AutoAwayTimer.Stop()
            If UpdateTimer IsNot Nothing Then UpdateTimer.Stop()

            ' These flags make the next login repeat the restore-status and auto-away-on-start
            ' handling in AfterLoginTimer_Tick and show the news feed check again.
            blnStatusChangedBackOnUnlockHandled = False
            blnMonitorAllPrevChatsGot = False
            AutoAwayOnStartHandled = False
            AutoAwayActive = False
            If IsLoggedIn = True And LoginView IsNot Nothing Then
                LoginView.LoginMessage = ""
            End If
            IsLoggedIn = False
            blnNewsVisible = False
            blnNewsFeedChecked = False
            FirePropertyChanged("NewsVisibility")
            FirePropertyChanged("NewsButtonVisibility")
            ' IsLoggedIn is already False here, so the taskbar gets only a description and no
            ' overlay before the login view appears.
            TaskBarOverlay()
            ShowLogin()

        Catch
            ' Errors during an automatic logout are not reported, so no error dialog appears while
            ' the user is away.
            If AutoLogout = False Then
                Globals.SystemError("MainWindow.Logout")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Detaches each control from its visitor before closing the controls, then starts a fresh list
    ''' so no stale control is reused.
    ''' </summary>
    Private Sub CloseAllChatViews()
        On Error Resume Next
        For Each chatcontrol In ChatControlsList
            chatcontrol.ThisChattingVisitor = Nothing
        Next
        CloseChatControls()
        ChatControlsList = New List(Of ChatUserControl)
    End Sub

    Private Sub Tabs_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Tabs.MouseEnter
        ShowGridPopupList()
    End Sub

    Private Sub Tabs_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles Tabs.MouseMove
        ShowGridPopupList()
    End Sub

    ''' <summary>
    ''' Only acts while the list panel is hidden: hovering a tab shows the matching list in the
    ''' popup canvas. The content is reassigned only when it changes. Opening the canvas starts the
    ''' hide timer, which closes it later.
    ''' </summary>
    Private Sub ShowGridPopupList()
        Try
            If ListViewHidden = True Then
                If TabChats.IsMouseOver = True Or TabClosed.IsMouseOver = True Or TabTeam.IsMouseOver = True Or TabSites.IsMouseOver = True Then
                    If TabChats.IsMouseOver = True Then
                        If PanelListPopup.Content IsNot ChattingVisitorsListView Then
                            PanelListPopup.Content = ChattingVisitorsListView
                        End If
                    ElseIf TabClosed.IsMouseOver = True Then
                        If PanelListPopup.Content IsNot ClosedChatsListView Then
                            PanelListPopup.Content = ClosedChatsListView
                        End If
                    ElseIf TabTeam.IsMouseOver = True Then
                        If PanelListPopup.Content IsNot OperatorsListView Then
                            PanelListPopup.Content = OperatorsListView
                        End If
                    ElseIf TabSites.IsMouseOver = True Then
                        If PanelListPopup.Content IsNot SitesListView Then
                            PanelListPopup.Content = SitesListView
                        End If
                    End If

                    If PanelListPopup.Content IsNot Nothing Then
                        If CanvasList.Visibility = Visibility.Collapsed Then
                            CanvasList.Visibility = Visibility.Visible
                            If ListViewHideTimer.IsEnabled = False Then
                                ListViewHideTimer.Start()
                            End If
                        End If
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub HideGridPopupList()
        On Error Resume Next
        CanvasList.Visibility = Visibility.Collapsed
        PanelListPopup.Content = Nothing
    End Sub

    ''' <summary>
    ''' Keeps the popup open while the pointer is over the tabs or the popup itself; otherwise hides
    ''' it and stops. The next ShowGridPopupList call starts the timer again.
    ''' </summary>
    Private Sub ListViewHideTimer_Tick(sender As Object, e As EventArgs) Handles ListViewHideTimer.Tick
        On Error Resume Next
        If Tabs.IsMouseOver = True Or CanvasList.IsMouseOver = True Then
            Exit Sub
        End If
        HideGridPopupList()
        ListViewHideTimer.Stop()
    End Sub

    ''' <summary>
    ''' One-shot: stops itself on its first tick. Auto-away-on-start is applied once per login, and
    ''' Logout resets the flag for the next one.
    ''' </summary>
    Private Sub AfterLoginTimer_Tick(sender As Object, e As EventArgs) Handles AfterLoginTimer.Tick
        Try
            Dim blnUpdated = False
            AfterLoginTimer.Stop()

            If AutoAwayOnStartHandled = False Then
                If My.Settings.AutoAwayOnStart Then
                    SetMyStatus(opStatus.Away)
                End If
                AutoAwayOnStartHandled = True
            End If

            ' Reapplies a status the user chose by hand if the server-side status differs, then
            ' clears the record. When that happens the chat list is refreshed instead of checking
            ' for updates and starting the canned-response refresh.
            If blnStatusChangedManually = True And blnStatusChangedBackOnUnlockHandled = False Then
                If WhosOn.OperatorStatus <> intStatusChangedManuallyTo Then
                    SetMyStatus(intStatusChangedManuallyTo)
                End If
                blnStatusChangedBackOnUnlockHandled = True
                blnStatusChangedManually = False
                intStatusChangedManuallyTo = 0
                blnUpdated = True
            End If

            If blnUpdated = False Then
                CheckForUpdates()
                RefreshCannedResponsesTimer.Start()
            Else
                UpdateChattingVisitors(Nothing)
            End If
        Catch
            Globals.SystemError("MainWindow.AfterLoginTimer")
        End Try
    End Sub

    ''' <summary>
    ''' One-shot: stops, then logs out without prompts if still logged in.
    ''' </summary>
    Private Sub AutoLogoutTimer_Tick(sender As Object, e As EventArgs) Handles AutoLogoutTimer.Tick
        Try
            AutoLogoutTimer.Stop()
            If IsLoggedIn Then
                Logout(True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One-shot; the Finally block stops it even after an error. Responses are fetched again if
    ''' never received or more than 60 minutes old: at 61 minutes they are fetched, at exactly 60
    ''' they are not.
    ''' </summary>
    Private Sub RefreshCannedResponsesTimer_Tick(sender As Object, e As EventArgs) Handles RefreshCannedResponsesTimer.Tick
        Try
            RefreshCannedResponsesTimer.Stop()
            If WhosOn.CannedResponses Is Nothing = False Then
                If Not WhosOn.CannedResponses.Received Or WhosOn.CannedResponses.MinutesSinceLastReceived > 60 Then
                    WhosOn.GetCannedResponses()
                End If
            End If
        Catch
        Finally
            RefreshCannedResponsesTimer.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' While a password change is pending the timer keeps running, so the tracking-code dialog is
    ''' retried on each tick until the change is done. The dialog is then shown once, modally.
    ''' </summary>
    Private Sub TrackingCodeTimer_Tick(sender As Object, e As EventArgs) Handles TrackingCodeTimer.Tick
        Try
            If MyConnectedUser.RequirePasswordChange = True Then
                Exit Sub
            End If
            TrackingCodeTimer.Stop()
            Dim TrackCodeWindow = New SiteTrackingCodeWindow() With {
                .WhosOn = WhosOn,
                .Owner = Me
            }
            TrackCodeWindow.Fill()
            TrackCodeWindow.ShowDialog()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Polled idle check. If both features are off the timer stops, but this tick still finishes;
    ''' both branches below are gated by their flags, so it does nothing further.
    ''' </summary>
    Private Sub AutoAwayTimer_Tick(sender As Object, e As EventArgs) Handles AutoAwayTimer.Tick
        Try
            If WhosOn Is Nothing Then Exit Sub
            If AutoAwayEnabled = False And AutoLogoutEnabled = False Then
                AutoAwayTimer.Stop()
            End If

            If AutoLogoutEnabled Then
                If IdleTime Is Nothing Then
                    IdleTime = New clsIdleTime
                End If
                ' Logs out once idle minutes exceed AutoLogoutMins. With 10 configured, 11 idle
                ' minutes log out. A value of 0 disables it, and pending wrap-ups postpone it to a
                ' later tick.
                If IdleTime.IdleMinutes > AutoLogoutMins And AutoLogoutMins > 0 Then
                    If WhosOn.ChattingVisitors.SomeWaitingForWrapUp = False And WhosOn.ClosedChats.SomeWaitingForWrapUp = False Then
                        Logout(True)
                        Exit Sub
                    End If
                End If
            End If

            If AutoAwayEnabled Then
                If IdleTime Is Nothing Then
                    IdleTime = New clsIdleTime
                End If
                ' Auto-away triggers only from Online, once the minute difference since last
                ' activity reaches AutoAwayMins. The mouse position is stored at that moment and
                ' compared later to detect the user's return.
                If AutoAwayActive = False Then
                    If WhosOn.MyConnectedUser.MyStatus = opStatus.Online Then
                        LastActiveForAutoAway = IdleTime.LastActiveTime
                        If DateAndTime.DateDiff(DateInterval.Minute, LastActiveForAutoAway, System.DateTime.Now) >= AutoAwayMins Then
                            TempMousePoint = MousePosition()
                            AutoAwayActive = True
                            blnStatusChangedManually = False
                            SetMyStatus(opStatus.Away)
                        End If
                    End If
                Else
                    If IdleTime Is Nothing Then
                        IdleTime = New clsIdleTime
                    End If
                    ' While away, return is detected by the mouse moving from the stored point or
                    ' by the idle time resetting to 0 seconds. Online is restored if
                    ' WhosOn.OperatorStatus evaluates as true; otherwise the away flag is simply
                    ' cleared.
                    Dim NewMousePoint = MousePosition()
                    Dim NewTimer = IdleTime.IdleSeconds 'Get current idle time
                    If (NewMousePoint.X <> TempMousePoint.X) Or (NewMousePoint.Y <> TempMousePoint.Y) Or NewTimer = 0 Then
                        LastActiveForAutoAway = DateAndTime.Now
                        LastActiveForAutoLogout = DateAndTime.Now

                        If WhosOn.OperatorStatus Then
                            SetMyStatus(opStatus.Online)
                        Else
                            AutoAwayActive = False
                        End If
                    End If
                End If
            End If
        Catch
        End Try
    End Sub
#End Region

End Class
