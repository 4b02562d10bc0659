' Builds the main window's startup state and handles the system events that drive login and
' logout. The constructor subscribes to session-switch and network-change events, reads saved
' settings into the values the rest of the window uses, and loads localized text into the server
' object. It then applies the saved theme, clamps stored sizes, and creates the stopped dispatcher
' timers before calling InitializeComponent. StartBrowserLoad begins WebView2 initialization, and
' FinishBrowserLoad finishes it on the UI thread. NetworkChanged and SessionSwitch respond mainly
' by starting AutoLogoutTimer or AfterLoginTimer or by going through the login path, and ShowLogin
' swaps the chat panel for the login control.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports WhosOnClientCore

Partial Public Class MainWindow
    Inherits Window

    Public ChatControlsList As New List(Of ChatUserControl)
    Private WhileLoading As Boolean = True

    Readonly ChatBackground As New Border
    Private CurrentTab As String = ""
    Private ReadOnly ListViewHideAtWidth As Integer = 800

    Private strMessageBarText As String = ""
    Private strMessageBarButtonText As String = ""
    Private strMessageBarButtonAction As String = ""
    ''' <summary>
    ''' Set by SessionSwitch on a screen lock to the operator status in force just before it was
    ''' switched to Away. It stays 0 until a lock has been handled.
    ''' </summary>
    Private intStatusChangedManuallyTo As Integer = 0
    Private intToolbarWidth As Integer = 80
    Private TempMousePoint As New Point
    Private PausedSiteTopMessageShown As Boolean = False

    ''' <summary>
    ''' Every step up to InitializeComponent runs before any XAML element exists, so none of them
    ''' may touch named controls. If any step throws, the steps after it are skipped.
    ''' </summary>
    Public Sub New()
        Try
            ' Failures while subscribing are swallowed, so the window still builds without these
            ' notifications.
            Try
                ' SystemEvents.SessionSwitch is a static event, so this window stays referenced
                ' for as long as the handler is attached.
                AddHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf SessionSwitch
                ' Raised on a worker thread, so NetworkChanged runs on the window's own.
                AddHandler System.Net.NetworkInformation.NetworkChange.NetworkAddressChanged, Sub(s, e) Dispatcher.BeginInvoke(Sub() NetworkChanged(s, e))
            Catch
            End Try

            ' Bindings in the XAML resolve against the window's own properties.
            Me.DataContext = Me

            ' ApplicationSettingsBase.Upgrade copies values saved by an earlier install into the
            ' current settings. Clearing the flag afterwards makes this happen on one start only.
            If My.Settings.UpgradeRequired Then
                My.Settings.Upgrade()
            End If
            My.Settings.UpgradeRequired = False

            Try
                ' Without this, WPF formats bound dates and numbers as en-US instead of the user's
                ' culture. OverrideMetadata throws if this type's metadata was already overridden,
                ' and the empty Catch absorbs that.
                FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))
            Catch
            End Try

            WindowPosition = New clsWindowPosition(Me)
            ' Loads the saved UI language before the many TextStringNoReplace lookups below.
            LoadStringResource(My.Settings.UILanguage)

            ' The new server object's licence supplies the application name, title and domain used
            ' just below.
            WhosOn = New clsServer
            AppName = WhosOn.ServerLicence.AppTitle
            AppTitle = WhosOn.ServerLicence.AppTitle & " 2018"
            Globals.AppDomain = WhosOn.ServerLicence.AppDomain
            AppIsWhiteLabel = WhosOn.ServerLicence.IsWhiteLabel
            ' In white-label mode the title is the bare application name, and both the order page
            ' and the support page point at the licence's domain.
            If AppIsWhiteLabel Then
                AppTitle = AppName
                AppOrderPage = Globals.AppDomain
                AppSupportPage = Globals.AppDomain
            End If
            ' True only when the application was launched through a ClickOnce deployment.
            AppIsClickOnceInstalled = System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed

            WhosOn.ClientVersion = GetBuild()
            WhosOn.ClientCommandDebugLogEnabled = My.Settings.DebugLog
            ' Focusing on chats is the inverse of the "show all visitors on start" setting.
            WhosOn.FocusOnChats = Not My.Settings.ShowAllVisitorsOnStart

            WhosOnServer = My.Settings.WhosOnServer
            WhosOnAuthString = My.Settings.WhosOnAuthString
            WhosOnUser = My.Settings.LastUserName
            WhosOnPass = My.Settings.LastPasswordEncrypted
            WhosOnName = My.Settings.MyName
            WhosOnDept = My.Settings.MyDepartment
            WhosOnAutoLogin = My.Settings.AutoLogin

            WhosOn.OperatorGreeting = My.Settings.DefaultMessage
            WhosOn.OperatorTransferMessage = My.Settings.DefaultTransferMessage
            WhosOn.CRMEndpoint = My.Settings.CRMEndpoint

            ' Each entry takes a resource key and a fallback text. Placeholders such as %VALUE%,
            ' %VALUE2% and %VALUE3% stay in the strings to be filled later.
            With WhosOn.TextStrings
                .Connected = TextStringNoReplace("lblConnected", "Connected")
                .NotConnected = TextStringNoReplace("lblNotConnected", "Not Connected")
                .TransferredTo = TextStringNoReplace("txtTransferredTo", "Transferred to")
                .TransferredToAll = TextStringNoReplace("txtTransferredToAll", "Transferred to all")
                .TransferredUnable = TextStringNoReplace("txtTransferredUnable", "Unable to transfer")
                .RequestedMonitor = TextStringNoReplace("txtMonitorRequested", "Requested moderator monitoring of this chat session.")
                .UnableToSendUserNotConnected = TextStringNoReplace("txtChatUnableToSend", "Unable to send message. The user is no longer connected.")
                .ErrorNoServer = TextStringNoReplace("lblErrorNoServer", "No server specified")
                .ErrorNoUserName = TextStringNoReplace("lblErrorNoUserName", "No username specified")
                .ErrorNoAuthString = TextStringNoReplace("lblErrorNoAuthString", "No authentication string specified")
                .ErrorNoDisplayName = TextStringNoReplace("lblErrorNoDisplayName", "No display name specified")
                .ErrorInvalidServerAddress = TextStringNoReplace("lblErrorInvalidServerAddress", "Invalid server address")
                .Invisible = TextStringNoReplace("txtInvisible", "Invisible")
                .UploadedFile = TextStringNoReplace("txtUploadedFile", "Uploaded File")
                .MonitorRequest = TextStringNoReplace("txtMonitorRequest", "%VALUE% requests that you monitor %VALUE2% On %VALUE3%")
                .MissedChatWith = TextStringNoReplace("txtPopupMissedChatMessage", "Missed chat with %VALUE% On %VALUE2%")
                .CallBackWith = TextStringNoReplace("txtPopupMissedCallBackMessage", "%VALUE% On %VALUE2% has requested a call back")
                .Seconds = TextStringNoReplace("txtSeconds", "Seconds")
                .Secs = TextStringNoReplace("txtSecs", "Secs")
                .Mins = TextStringNoReplace("txtMins", "Mins")
                .ChatWith = TextStringNoReplace("txtPopupChatWith", "Chat with %VALUE%")
                .ChattingTo = TextStringNoReplace("lblChattingTo", "Chatting to %VALUE%")
                .Monitoring = TextStringNoReplace("txtMonitoring", "Monitoring")
                .MonitoredBy = TextStringNoReplace("lblMonitoredBy", "Monitored by %VALUE%")
                .Closed = TextStringNoReplace("lblClosed", "Closed")
                .ClosedAt = TextStringNoReplace("lblClosedAt", "Closed at")
                .ChattedFor = TextStringNoReplace("lblChattedFor", "Chatted for")
                .Chatting = TextStringNoReplace("txtChatting", "Chatting")
                .Waiting = TextStringNoReplace("txtWaiting", "Waiting")
                .Missed = TextStringNoReplace("txtMissed", "Missed")
                .Invited = TextStringNoReplace("lblInvited", "Invited")
                .Prospect = TextStringNoReplace("lblProspect", "Prospect")
                .Customer = TextStringNoReplace("lblCustomer", "Customer")
                .MissedAt = TextStringNoReplace("lblMissedAt", "Missed at")
                .Typing = TextStringNoReplace("txtTyping", "Typing")
                .AutoAccept = TextStringNoReplace("txtAutoAccept", "Auto accept")
                .Queued = TextStringNoReplace("txtQueued", "Queued")
                .NotTaken = TextStringNoReplace("txtNotTaken", "Not taken")
                .NewVisitor = TextStringNoReplace("lblNew", "New")
                .Returning = TextStringNoReplace("lblReturning", "Returning")
                .HasLeftTheConversation = TextStringNoReplace("txtVisitorLeft", "%VALUE% has left the conversation")
                .ChatAquiredFrom = TextStringNoReplace("txtChatAquiredFrom", "Chat acquired from %VALUE%")
                .Today = TextStringNoReplace("txtToday", "Today")
                .Yesterday = TextStringNoReplace("txtYesterday", "Yesterday")
                .CannedResponses = TextStringNoReplace("lblCannedResponses", "Canned Responses")
                .MyCannedResponses = TextStringNoReplace("lblCannedResponsesMy", "My Canned Responses")
                .AndS = TextStringNoReplace("txtAnd", "and")
                .OnS = TextStringNoReplace("txtOn", "On")
                .PleaseFindAttached = TextStringNoReplace("txtPleaseFindAttached", "Please find attached")
                .WaitingForWrapUp = TextStringNoReplace("txtWrapUpWaiting", "Waiting For Wrap Up")
                .StatusOnline = TextStringNoReplace("lblStatusOnline", "Online")
                .StatusBusy = TextStringNoReplace("lblStatusBusy", "Busy")
                .StatusBRB = TextStringNoReplace("lblStatusBRB", "Be Right Back")
                .StatusAway = TextStringNoReplace("lblStatusAway", "Away")
                .StatusOffline = TextStringNoReplace("lblStatusOffline", "Offline")
                .AvgWait = TextStringNoReplace("txtAveWaitTime", "Avg Wait")
                .CallBack = TextStringNoReplace("txtCallBack", "Call Back")
                .CallStarted = TextStringNoReplace("txtCallBackStarted", "Calling")
                .CallAnswered = TextStringNoReplace("txtCallBackAnswered", "Call answered")
                .CallFailed = TextStringNoReplace("txtCallBackFailed", "Call Failed")
                .CallCompleted = TextStringNoReplace("txtCallBackCompleted", "Call completed")
                .PendingMissed = TextStringNoReplace("txtPopupPendingMissed", "There are %VALUE% pending missed chats")
                .Visitor = TextStringNoReplace("txtVisitor", "Visitor")
                .Visitors = TextStringNoReplace("txtVisitors", "Visitors")
            End With

            ApplicationMainWindow = Me

            ' The saved password is stored encrypted, and it is decrypted only when it is
            ' non-empty.
            If WhosOnPass.Length > 0 Then
                WhosOnPass = WhosOnClientCore.Globals.StringEncryptor.DecryptString(WhosOnPass)
            End If
            ' Auto login needs a server, an auth string and a username. For example, an empty
            ' saved username turns WhosOnAutoLogin off, and the next check then clears the
            ' password.
            If WhosOnServer.Length = 0 OrElse WhosOnAuthString.Length = 0 OrElse WhosOnUser.Length = 0 Then
                WhosOnAutoLogin = False
            End If
            ' Without auto login the decrypted password is not kept. ShowLogin also blanks the
            ' password box in that case.
            If Not WhosOnAutoLogin Then
                WhosOnPass = ""
            End If

            ShowNotifications = My.Settings.ShowNotifications
            ' Chat-warning notifications follow the general notification setting rather than a
            ' setting of their own.
            ShowNotificationsChatWarning = ShowNotifications
            ShowNotificationsVisitors = My.Settings.ShowVisitorNotifications
            ListenModeActive = My.Settings.SupervisorMode
            CannedResponsesAlwaysOpen = My.Settings.CannedResponsesVisible
            FollowBrowserPopout = My.Settings.BrowserPopout
            blnToolbarSmall = My.Settings.ToolbarSmall

            ' A saved theme value that matches no Case leaves MyTheme unchanged.
            Select Case My.Settings.Theme
                Case clsTheme.ThemeStyle.Light
                    MyTheme.SetLightTheme()
                Case clsTheme.ThemeStyle.Dark
                    MyTheme.SetDarkTheme()
                Case clsTheme.ThemeStyle.Blue
                    MyTheme.SetBlueTheme()
                Case clsTheme.ThemeStyle.QUAROVIO
                    MyTheme.SetQUAROVIOTheme()
                Case clsTheme.ThemeStyle.Purple
                    MyTheme.SetPurpleTheme()
                Case clsTheme.ThemeStyle.Green
                    MyTheme.SetGreenTheme()
            End Select
            MyTheme.ChatSoundType = My.Settings.ChatSound

            Office365Enabled = My.Settings.Office365Enabled
            Office365Username = My.Settings.Office365UserName
            Office365Password = My.Settings.Office365Password
            Office365URL = My.Settings.Office365URL
            Office365SaveChats = My.Settings.Office365SaveChats
            Office365SaveChatsToFolderID = My.Settings.Office365SaveChatsToFolderID
            Office365CCSentTrancripts = My.Settings.Office365CCSentTranscripts
            ' Uses the same rule as the login password: only a non-empty stored value is
            ' decrypted.
            If Office365Password.Length > 0 Then
                Office365Password = WhosOnClientCore.Globals.StringEncryptor.DecryptString(Office365Password)
            End If

            ' Both inactivity clocks start counting from the moment the window is constructed.
            LastActiveForAutoAway = Now
            LastActiveForAutoLogout = Now

            AutoAwayEnabled = My.Settings.AutoAway
            AutoAwayMins = My.Settings.AutoAwayMins
            AutoLogoutEnabled = My.Settings.AutoLogout
            AutoLogoutMins = My.Settings.AutoLogoutMins
            AutoLogoutOnLock = My.Settings.LogoutOnLock

            ChatTextboxHeight = My.Settings.ChatTextBoxHeight
            MissedChatTextboxHeight = My.Settings.MissedChatTextBoxHeight
            CannedResponsesDefaultWidth = My.Settings.CannedResponsesWidth
            SiteSortOrder = My.Settings.SiteSortOrder
            ShowEmoji = True
            ShowOtherUsersActiveChats = My.Settings.ShowOtherUsersActiveChats
            ShowOperatorStatusGroups = My.Settings.GroupOperators
            ShowOperatorsWhenOffline = My.Settings.ShowOffLineTeam
            ShowAllSkillsForTransfer = My.Settings.ShowAllSkillsForTransfer
            ShowOperatorsForTransferOnlyOnline = My.Settings.ShowOperatorsForTransferOnlyOnline

            ' Keeps both textbox heights between 20 and 300. For example, a saved 500 becomes 300
            ' and a saved 5 becomes 20.
            If ChatTextboxHeight < 20 Then ChatTextboxHeight = 20
            If ChatTextboxHeight > 300 Then ChatTextboxHeight = 300
            If MissedChatTextboxHeight < 20 Then MissedChatTextboxHeight = 20
            If MissedChatTextboxHeight > 300 Then MissedChatTextboxHeight = 300

            ' A zero or negative number of minutes disables the feature even when its setting is
            ' on.
            If AutoAwayMins <= 0 Then AutoAwayEnabled = False
            If AutoLogoutMins <= 0 Then AutoLogoutEnabled = False

            ' Every timer here is a DispatcherTimer, so its Tick runs on the UI thread. Other code
            ' starts them; in this file, NetworkChanged and SessionSwitch start AutoLogoutTimer
            ' and AfterLoginTimer.
            AutoAwayTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
            AutoAwayTimer.Stop()
            AfterConnectedTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(50)}
            AfterConnectedTimer.Stop()
            AfterLoginTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(600)}
            AfterLoginTimer.Stop()
            CloseChatWindowTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
            CloseChatWindowTimer.Stop()
            TabChangerTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
            TabChangerTimer.Stop()
            RefreshCannedResponsesTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(10)}
            RefreshCannedResponsesTimer.Stop()
            AutoLogoutTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(350)}
            AutoLogoutTimer.Stop()
            TrackingCodeTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(2)}
            TrackingCodeTimer.Stop()
            ListViewHideTimer = New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(400)}
            ListViewHideTimer.Stop()

            InitializeComponent()

            DefaultTextStrings.Load()
        Catch
            ' Any exception during construction is reported with its location, and the remaining
            ' setup steps do not run.
            SystemError("MainWindow.New", "")
        End Try
    End Sub

    ''' <summary>
    ''' Must be called on the UI thread, because TaskScheduler.FromCurrentSynchronizationContext
    ''' throws when there is no synchronization context. The continuation therefore runs on that
    ''' same thread.
    ''' </summary>
    Private Sub StartBrowserLoad()
        WebviewLoader = GlobalWebview.EnsureCoreWebView2Async(WebView2Environment)
        WebviewLoader.ContinueWith(AddressOf FinishBrowserLoad, TaskScheduler.FromCurrentSynchronizationContext())
    End Sub

    ''' <summary>
    ''' The continuation runs whether initialization succeeded or faulted. If it faulted, reading
    ''' CoreWebView2 throws and the error is reported through the Catch.
    ''' </summary>
    Private Sub FinishBrowserLoad(LoadTask As Task)
        Try
            ' With the built-in dialogs off, a page's alert, confirm and prompt calls raise
            ' ScriptDialogOpening instead of showing a dialog.
            GlobalWebview.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = False
            ' The DevTools Protocol call replaces the user-agent string for this webview's
            ' requests. The returned task is not awaited, so a failure inside it never reaches the
            ' Catch.
            GlobalWebview.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.setUserAgentOverride", "{""userAgent"":""Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/49.0.2623.28 Safari/537.36 WhosOn""}")
        Catch ex As Exception
            SystemError("MainWindow.FinishBrowserLoad", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reacts to address changes only after more than 30 seconds logged in. For example, a change
    ''' 20 seconds after login is ignored, while one 45 seconds after login starts AutoLogoutTimer.
    ''' </summary>
    Private Sub NetworkChanged(sender As Object, e As EventArgs)
        Try
            If IsLoggedIn Then
                If DateDiff(DateInterval.Second, LoggedInAt, Now) > 30 Then
                    AutoLogoutTimer.Start()
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub SessionSwitch(sender As Object, e As Microsoft.Win32.SessionSwitchEventArgs)
        Try
            Select Case e.Reason
                Case Microsoft.Win32.SessionSwitchReason.SessionLogoff
                    ' On a Windows logoff, a logged-in operator is logged out through the timer.
                    If IsLoggedIn Then AutoLogoutTimer.Start()
                Case Microsoft.Win32.SessionSwitchReason.SessionLock
                    ' On a screen lock, the operator is logged out when that option is on, or when
                    ' the connection or login is already gone.
                    If AutoLogoutOnLock Or Not WhosOn.IsConnected Or Not IsLoggedIn Then
                        AutoLogoutTimer.Start()
                    Else
                        ' Otherwise the user stays logged in. The status in force before locking
                        ' is recorded, and the manual-change flags are set before the status is
                        ' changed to Away.
                        blnStatusChangedManually = True
                        ' Clearing this flag leaves the return from Away for the unlock path to
                        ' handle.
                        blnStatusChangedBackOnUnlockHandled = False
                        ' The prior status must be read before SetMyStatus overwrites it with
                        ' Away.
                        intStatusChangedManuallyTo = WhosOn.MyConnectedUser.MyStatus
                        SetMyStatus(clsServer.opStatus.Away)
                    End If
                Case Microsoft.Win32.SessionSwitchReason.SessionUnlock
                    If Not WhosOn.IsConnected Or Not IsLoggedIn Then
                        ' Reads the settings directly rather than WhosOnAutoLogin, so a re-login
                        ' needs both a stored password and the AutoLogin setting.
                        If My.Settings.LastPasswordEncrypted.Length > 0 And My.Settings.AutoLogin Then
                            LoginInfoEntered()
                        End If
                    Else
                        ' When the session is still live, the unlock hands off to AfterLoginTimer.
                        AfterLoginTimer.Start()
                    End If
                Case Microsoft.Win32.SessionSwitchReason.SessionLogon
                    ' WhosOnAutoLogin was already turned off in the constructor if the server,
                    ' auth string or username was missing.
                    If Not WhosOnAutoLogin Then
                        ShowLogin()
                    Else
                        LoginInfoEntered()
                    End If
            End Select
        Catch
            SystemError("MainWindow.SessionSwitch", "")
        End Try
    End Sub

    ''' <summary>
    ''' Hides the toolbar, the list, and the feedback and settings buttons, puts the login control
    ''' in PanelChat, and closes the connecting popup.
    ''' </summary>
    Private Sub ShowLogin()
        Try
            TabStatus.IsSelected = False
            PanesActive = False
            WindowTitle.Text = AppName & " Login"

            ' The login control is created once and reused. On reuse, its password box is cleared
            ' only when auto login is off.
            If LoginView Is Nothing Then
                LoginView = New LoginControl
            ElseIf Not WhosOnAutoLogin Then
                LoginView.txtPassword.Password = ""
            End If

            LoginView.Visibility = Visibility.Visible
            LoginView.btnLogin.IsEnabled = True

            BorderListView.Visibility = Visibility.Collapsed
            BorderToolBar.Visibility = Visibility.Collapsed
            btnFeedback.Visibility = Visibility.Collapsed
            btnSettings.Visibility = Visibility.Collapsed

            PanelChat.Visibility = Visibility.Visible
            PanelChat.Content = LoginView
            PopupConnecting.IsOpen = False

            ' Focus moves the keyboard to the control, and SetFocus is the control's own focus
            ' step.
            LoginView.Focus()
            LoginView.SetFocus()

            ' When a username is already filled in but there is no password, StartFocus is called,
            ' for example after a lock with auto login off.
            If LoginView.txtUsername.Text.Length > 0 And LoginView.txtPassword.Password.Length = 0 Then
                LoginView.StartFocus()
            End If
        Catch
            SystemError("MainWindow.ShowLogin", "")
        End Try
    End Sub

End Class
