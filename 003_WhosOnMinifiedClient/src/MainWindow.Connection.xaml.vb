' Switches the main content panel (PanelChat) between the site, canned-response, settings,
' feedback, supervisor, missed-chat and file views, and reacts to events raised by the WhosOn
' connection object. Login runs in stages. Loaded either shows the login prompt or auto-logs in.
' When the server raises Connected, WhosOn_Connected records the session facts and starts
' AfterConnectedTimer, whose tick runs Connected to save the settings, give WhosOn to the child
' views and draw the first lists. Disconnected and ServerClosedSession log out and bring the main
' window back. The data handlers redraw SiteView only for data that belongs to SelectedSite, and
' almost every method reports its exceptions through Globals.SystemError under its own method
' name.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TaskbarClock.Clock
Imports C1.WPF.FlexGrid
Imports GemBox.Document
Imports GemBox.Spreadsheet
Imports LiveCharts
Imports LiveCharts.Wpf
Imports Microsoft.Win32
Imports Lorlaro.WhosOn.Office365
Imports WhosOnClientCore
Imports WhosOnClientCore.Globals
Imports WhosOnFastviewer
Imports WindowsPowerManagement

Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shows SiteView for SelectedSite, or ChatBackground when no site is selected. The costly
    ''' reload (server requests, resetting selections, redrawing) runs only when the site differs
    ''' from the one SiteView last showed or SiteView was not already the panel content. Clicking
    ''' the visible site again therefore does nothing beyond hiding popups.
    ''' </summary>
    Private Sub ShowSitePane()
        Try
            HideGridPopupListIfNarrow()
            HideFollowWindow()
            If SelectedSite IsNot Nothing Then
                Dim blnSiteChanged As Boolean
                ' This must be worked out before the next line, because after that assignment the
                ' panel content is always SiteView.
                If PanelChat.Content IsNot SiteView Then blnSiteChanged = True
                PanelChat.Content = SiteView
                If Not SiteView.ThisSite Is SelectedSite Or blnSiteChanged = True Then
                    ' ViewingDate is seeded from the site's local date only the first time
                    ' SiteView gets a site. After a switch between sites, the previously chosen
                    ' date is kept and is passed to GetPreviousChatsForSite below.
                    If SiteView.ThisSite Is Nothing Then SiteView.ViewingDate = SelectedSite.SiteCurrentTime.Date
                    SiteView.ThisSite = SelectedSite
                    Dim Totals As clsDayTotals = SelectedSite.TotalsForDate(SelectedSite.SiteCurrentTime.Date)
                    Dim NeedsUpdating As Boolean = (Totals Is Nothing OrElse Totals.NeedsUpdating)
                    ' These calls ask the server for data. The handlers further down redraw
                    ' SiteView only when the arriving data's site is still SelectedSite, so
                    ' answers for a site the user has left are ignored.
                    WhosOn.GetDaySummary(SelectedSite)
                    WhosOn.GetMonthSummary(SelectedSite)
                    WhosOn.GetPreviousChatsForSite(SelectedSite, SiteView.ViewingDate)
                    ' Clears the previous-chat selection and closes the visit detail, so the newly
                    ' shown site opens with nothing carried over from the last one.
                    SelectedSite.PreviousChatSelectedChatUID = ""
                    SiteView.SetSelectedTab()
                    SiteView.PreviousChatVisible = False
                    SiteView.VisitListCurrent.VisitDetailVisible = False
                    SiteView.VisitListCurrent.VisitDetailSelectedKey = ""
                    SiteView.FillSite()
                    SiteView.UpdateVisitorsView()
                    SiteView.UpdatePreviousChatsView()
                    SiteView.UpdateChatSearchView()
                    SiteView.GetVisitList()
                    SiteView.GetReport()
                    ' Keeps the site's row in the sites list in step with the freshly loaded pane.
                    SitesListView.UpdateSite(SelectedSite)
                End If
            Else
                PanelChat.Content = ChatBackground
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowSitePane", "")
        End Try
    End Sub
    ''' <summary>
    ''' The editor is created and its tree filled only on first use. Later calls reuse the same
    ''' instance without refilling the tree. The popup list is hidden unconditionally, so the
    ''' narrow-window check that follows has nothing left to hide.
    ''' </summary>
    Private Sub ShowCannedResponses()
        Try
            HideGridPopupList()
            HideGridPopupListIfNarrow()
            HideFollowWindow()
            BorderListView.Visibility = Visibility.Hidden
            If CannedResponsesEditView Is Nothing Then
                CannedResponsesEditView = New CannedResponsesEditControl
                CannedResponsesEditView.WhosOn = WhosOn
                CannedResponsesEditView.FillCannedTree()
            End If
            ' Content is replaced only when it differs, so reopening the editor keeps its current
            ' state.
            If PanelChat.Content IsNot CannedResponsesEditView Then PanelChat.Content = CannedResponsesEditView
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowSettingsPane", "")
        End Try
    End Sub
    ''' <summary>
    ''' OptionsView is created once, but it gets WhosOn again and is refreshed on every call so it
    ''' reflects the current connection. Unchecking btnFeedback and clearing the tab selection
    ''' leaves no other tab or toggle looking active while settings are shown.
    ''' </summary>
    Private Sub ShowSettings()
        Try
            If OptionsView Is Nothing Then OptionsView = New OptionsControl
            OptionsView.WhosOn = WhosOn
            OptionsView.Refresh()
            BorderListView.Visibility = Visibility.Hidden
            HideFollowWindow()
            PanelChat.Content = OptionsView
            TabStatus.IsSelected = False
            btnFeedback.IsChecked = False
            Tabs.SelectedItem = Nothing
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowSettings", "")
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors ShowSettings: unchecking btnSettings makes the two toolbar toggles behave as a pair
    ''' where only one is on. FeedbackView is created lazily and then reused.
    ''' </summary>
    Private Sub ShowFeedback()
        Try
            If FeedbackView Is Nothing Then FeedbackView = New FeedbackControl
            BorderListView.Visibility = Visibility.Hidden
            HideFollowWindow()
            PanelChat.Content = FeedbackView
            TabStatus.IsSelected = False
            btnSettings.IsChecked = False
            Tabs.SelectedItem = Nothing
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowFeedback", "")
        End Try
    End Sub
    ''' <summary>
    ''' SupervisorView is not created here. It is placed in the panel first and then told to Update.
    ''' </summary>
    Private Sub ShowSupervisorView()
        Try
            HideGridPopupListIfNarrow()
            HideFollowWindow()
            BorderListView.Visibility = Visibility.Hidden
            PanelChat.Content = SupervisorView
            SupervisorView.Update()
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowSupervisorView", "")
        End Try
    End Sub
    ''' <summary>
    ''' Hides the popup list outright before the narrow check, then shows the missed-chats list and
    ''' asks it to Update.
    ''' </summary>
    Private Sub ShowMissedChatsView()
        Try
            HideGridPopupList()
            HideGridPopupListIfNarrow()
            HideFollowWindow()
            BorderListView.Visibility = Visibility.Hidden
            PanelChat.Content = MissedChatsListView
            MissedChatsListView.Update()
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowMissedChatsView", "")
        End Try
    End Sub
    ''' <summary>
    ''' Like OptionsView, FilesView is created lazily but receives WhosOn on every call before its
    ''' Update.
    ''' </summary>
    Private Sub ShowFilesView()
        Try
            HideGridPopupList()
            If FilesView Is Nothing Then FilesView = New OptionsFiles
            FilesView.WhosOn = WhosOn
            HideGridPopupListIfNarrow()
            HideFollowWindow()
            BorderListView.Visibility = Visibility.Hidden
            PanelChat.Content = FilesView
            FilesView.Update()
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowMissedChatsView", "")
        End Try
    End Sub
    ''' <summary>
    ''' Hides the floating list canvas when the supervisor tab is selected or the window is within
    ''' 100 pixels of its minimum width. For example, with MinWidth 800, a width of 900 hides the
    ''' list (900 &lt;= 900) and a width of 901 keeps it.
    ''' </summary>
    Private Sub HideGridPopupListIfNarrow()
        If TabSupervisor.IsSelected Or Me.Width <= (Me.MinWidth + 100) Then
            If CanvasList.Visibility = Visibility.Visible Then HideGridPopupList()
        End If
    End Sub
    ''' <summary>
    ''' The tabs and toolbar stay hidden and disabled from startup until Connected reveals them, so
    ''' nothing in them can be used before a login completes.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try
            Tabs.IsEnabled = False
            Tabs.Visibility = Visibility.Hidden
            BorderToolBar.Visibility = Visibility.Hidden
        Catch ex As Exception
            Globals.SystemError("MainWindow.Init", "")
        End Try
    End Sub
    ''' <summary>
    ''' Start runs first. Auto-login then skips the prompt and goes straight to LoginInfoEntered.
    ''' WhileLoading is cleared after either path returns.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Start()
            If Globals.WhosOnAutoLogin = False Then
                ShowLogin()
            Else
                LoginInfoEntered()
            End If
            WhileLoading = False
        Catch ex As Exception
            Globals.SystemError("MainWindow.Loaded", "")
        End Try
    End Sub
    ''' <summary>
    ''' Passes False to WhosOn.Disconnect, then points WhosOn back at the server held in Globals for
    ''' the next connection attempt.
    ''' </summary>
    Public Sub Disconnect()
        WhosOn.Disconnect(False)
        WhosOn.WhosOnServer = Globals.WhosOnServer
    End Sub
    ''' <summary>
    ''' Localised text looked up by key, with the English wording as the fallback.
    ''' </summary>
    Public ReadOnly Property ConnectingMessage As String
        Get
            Return Globals.TextString("lblConnecting", "Connecting To WhosOn", "", "", "")
        End Get
    End Property
    ''' <summary>
    ''' The timer is stopped before Connected runs, so each Start causes exactly one Connected call.
    ''' </summary>
    Private Sub AfterConnectedTimer_Tick(sender As Object, e As EventArgs) Handles AfterConnectedTimer.Tick
        AfterConnectedTimer.Stop()
        Connected()
    End Sub
    ''' <summary>
    ''' Finishes a login on the UI timer tick after WhosOn_Connected. It saves the login details,
    ''' loads canned responses if the server needs them fetched now, reveals the tabs, gives WhosOn
    ''' to each view before drawing the lists, starts the idle and after-login timers, and records
    ''' the server in the recent-servers list.
    ''' </summary>
    Private Sub Connected()
        Try
            ' Stopped again so that a direct call also leaves the timer stopped.
            AfterConnectedTimer.Stop()
            My.Settings.LastUserName = WhosOnUser
            ' The password is saved only in the form returned by StringEncryptor.EncryptString,
            ' not as entered.
            My.Settings.LastPasswordEncrypted = WhosOnClientCore.Globals.StringEncryptor.EncryptString(WhosOnPass)
            My.Settings.WhosOnServer = WhosOnServer
            My.Settings.WhosOnAuthString = WhosOnAuthString
            My.Settings.MyName = WhosOnName
            My.Settings.MyDepartment = WhosOnDept
            My.Settings.AutoLogin = WhosOnAutoLogin
            WhosOn.OperatorToOperatorChatCacheDays = My.Settings.OperatorChatCacheDays
            ClosedChatsListView.ClosedChatsOnly = True
            LoadSuggestions()
            ' A blocking fetch happens only when the server does not send canned responses after
            ' login and is not a Version19 server. Each DoEvents lets the label repaint before and
            ' after the wait.
            If Not WhosOn.GetCannedResponsesAfterLoginEnabled And Not WhosOn.Capabilities.Version19 Then
                lblConnecting.Text = Globals.TextString("lblLoadingCanned", "Loading canned responses", "", "", "")
                DoEvents()
                WhosOn.GetCannedResponses()
                lblConnecting.Text = ""
                DoEvents()
            End If
            ' These references are taken after the possible fetch above, so they point at the
            ' loaded collections.
            CannedResponses = WhosOn.CannedResponses
            Skills = WhosOn.UserSkills
            PanesActive = True
            Tabs.Visibility = Visibility.Visible
            Tabs.IsEnabled = True
            ' The chats tab is selected and its content shown before ChatBackground takes the main
            ' panel.
            TabChats.IsSelected = True
            ShowTabContent()
            PanelChat.Content = ChatBackground
            BorderToolBar.Visibility = Visibility.Visible
            ChattingVisitorsListView.WhosOn = WhosOn
            ClosedChatsListView.WhosOn = WhosOn
            MissedChatsListView.WhosOn = WhosOn
            SitesListView.WhosOn = WhosOn
            SupervisorView.WhosOn = WhosOn
            SiteView.WhosOn = WhosOn
            NewsView.WhosOn = WhosOn
            PanelNews.Content = NewsView
            ' The server's first lists came before these views had it, so they are drawn now.
            UpdateChattingVisitors(Nothing)
            UpdateMissedChats()
            UpdateSites()
            ShowStatus()
            ' Both idle stamps start at login time, so idle time is measured from the moment of
            ' connecting.
            LastActiveForAutoAway = Now
            LastActiveForAutoLogout = Now
            ' AutoAwayTimer serves both auto-away and auto-logout, so it starts if either one is
            ' enabled.
            If AutoAwayEnabled Or AutoLogoutEnabled Then
                AutoAwayTimer.Start()
            End If
            AfterLoginTimer.Start()
            ' Looks up the entry for this server, adding one if it is missing. Its details are
            ' overwritten on every login and the whole list is then saved.
            If RecentServers IsNot Nothing Then
                Dim TheServer As clsRecentServer = GetRecentServer(WhosOnServer)
                If TheServer Is Nothing Then
                    TheServer = New clsRecentServer
                    TheServer.Server = WhosOnServer
                    RecentServers.Add(TheServer)
                End If
                TheServer.AuthenticationString = WhosOnAuthString
                TheServer.Department = WhosOnDept
                TheServer.DisplayName = WhosOnName
                TheServer.UserName = WhosOnUser
                TheServer.PortalURL = WhosOn.ServerLicence.SettingsPortalURL
                SaveRecentServers()
            End If
            ' The root folder subjects are replaced with localised titles only once the responses
            ' have been received.
            If WhosOn.CannedResponses.Received Then
                If WhosOn.CannedResponses.Root IsNot Nothing Then WhosOn.CannedResponses.Root.Subject = DefaultTextStrings.CannedResponses
                If WhosOn.CannedResponses.MyRoot IsNot Nothing Then WhosOn.CannedResponses.MyRoot.Subject = DefaultTextStrings.CannedResponsesMy
            End If
            ' The visibility properties are raised again because the user's rights and the server
            ' capabilities are known only now.
            PopupConnecting.IsOpen = False
            FirePropertyChanged("TabSupervisorVisibility")
            FirePropertyChanged("TabMissedChatsVisibility")
            FirePropertyChanged("TabClosedChatsVisibility")
            FirePropertyChanged("TabFilesVisibility")
            FirePropertyChanged("TabCannedResponsesVisibility")
            FirePropertyChanged("NewsButtonVisibility")
        Catch ex As Exception
            Globals.SystemError("MainWindow.Connected", "")
        End Try
    End Sub
    ''' <summary>
    ''' Records the licence, capability and session facts, and marks the user logged in. Clearing
    ''' blnManualLogout means a later drop is reported by WhosOn_Disconnected. The rest of the work
    ''' is deferred to AfterConnectedTimer, which calls Connected on its tick.
    ''' </summary>
    Private Sub WhosOn_Connected(sender As Object, e As EventArgs) Handles WhosOn.Connected
        Try
            MyConnectedUser = WhosOn.MyConnectedUser
            AppName = WhosOn.ServerLicence.AppTitle
            AppIsWhiteLabel = WhosOn.ServerLicence.IsWhiteLabel
            ' Builds the window title: a non-white-label title gets " 2018" appended, and a
            ' white-label title uses the licence AppTitle unchanged.
            If Not AppIsWhiteLabel Then
                AppTitle = WhosOn.ServerLicence.AppTitle + " 2018"
            Else
                AppTitle = WhosOn.ServerLicence.AppTitle
            End If
            WhosOnChatURL = WhosOn.ServerLicence.ChatURL
            WhosOnIs18Server = WhosOn.Capabilities.Version18
            WhosOnIs19Server = WhosOn.Capabilities.Version19
            WhosOnServerRevision = WhosOn.ServerLicence.BuildRevision
            WebChartsURL = WhosOn.ServerLicence.WebChartsURL
            blnManualLogout = False
            IsLoggedIn = True
            LoggedInAt = Now
            AfterConnectedTimer.Start()
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_Connected", "")
        End Try
    End Sub
    ''' <summary>
    ''' Scans RecentServers in order and returns the first entry whose Server equals the argument.
    ''' It returns Nothing when there is no match, or when the scan throws, for example because
    ''' RecentServers is Nothing.
    ''' </summary>
    Private Function GetRecentServer(Server As String) As clsRecentServer
        Try
            For Each ThisServer As clsRecentServer In RecentServers
                If ThisServer.Server = Server Then Return ThisServer
            Next
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Joins each entry's Line into one string, adding no separator, and skips entries whose Server
    ''' or AuthenticationString is empty. If anything throws, the exception is swallowed and the
    ''' saved setting stays as it was.
    ''' </summary>
    Private Sub SaveRecentServers()
        Try
            Dim NewSetting As String = ""
            For Each ThisRC As clsRecentServer In RecentServers
                If ThisRC.Server.Length > 0 And ThisRC.AuthenticationString.Length > 0 Then
                    NewSetting &= ThisRC.Line
                End If
            Next
            My.Settings.RecentServers = NewSetting
        Catch
        End Try
    End Sub
    Private Sub WhosOn_AllSitesUpdated(sender As Object, e As EventArgs) Handles WhosOn.AllSitesUpdated
        Try
            ' Applies the current listen mode once all sites are known.
            WhosOn.OperatorListenMode = ListenModeActive
            ' Starts TrackingCodeTimer only for admins on Version18 servers whose gateway uses an
            ' external address, when at least one site lacks tracking code and the user has not
            ' hidden the popup.
            If WhosOnIs18Server And MyConnectedUser.Rights.Admin Then
                If WhosOn.GatewayUsingExternalAddress Then
                    ' Show dialog for sites without tracking code
                    If WhosOn.Sites.AnySitesWithoutTrackingCode Then
                        If My.Settings.HideTrackingPopup = False Then
                            TrackingCodeTimer.Start()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_AllSitesUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets each step run even if an earlier one fails. A manual logout is
    ''' ignored entirely. The lost-connection text, with its reason appended, is used when the
    ''' connection failed or the close was not graceful; otherwise the server-closed text is shown.
    ''' </summary>
    Private Sub WhosOn_Disconnected(sender As Object, e As EventArgs) Handles WhosOn.Disconnected
        On Error Resume Next
        If blnManualLogout = False Then
            Dim msg As String = ""
            If WhosOn.ConnectionFailed Or blnGracefullClose = False Then
                msg = TextString("txtServerLost", "Lost connection to %APPNAME%", "", "", "") & " " & WhosOn.ConnectionFailedReason
            Else
                msg = TextString("txtServerClosed", "%APPNAME% Server has closed your connection. Please reconnect.", "", "", "")
            End If
            ShowApplicationMessageBar(msg, False, "", "")
            Logout(True)
            ShowMainWindow()
            TaskBarOverlayNotConnected()
            ShowNotification(WhosOnClientCore.Globals.TextStrings.NotConnected, msg, "", clsEventNotification.ePopupType.NotConnected)
        End If
    End Sub
    ''' <summary>
    ''' Applies the server's view of the current user. Listen mode survives only for named users who
    ''' are supervisor, admin or team leader and who also have CanTrain. For example, a team leader
    ''' without CanTrain loses it. Named users also get the menu, title and tab visibilities
    ''' refreshed, and the password prompt when required.
    ''' </summary>
    Private Sub WhosOn_MyUserUpdated(sender As Object, e As EventArgs) Handles WhosOn.MyUserUpdated
        Try
            If MyConnectedUser.IsNamedUser Then
                If ListenModeActive Then
                    If Not MyConnectedUser.IsSupervisor And Not MyConnectedUser.Rights.Admin And Not MyConnectedUser.Rights.TeamLeader Then
                        ListenModeActive = False
                    End If
                    If Not MyConnectedUser.Rights.CanTrain Then ListenModeActive = False
                End If
                SettingsMenu.Create()
                ' Replaces the literal "(Invisible)" in the server's title with its localised
                ' word.
                WindowTitle.Text = WhosOn.WindowTitle.Replace("(Invisible)", "(" & DefaultTextStrings.Invisible & ")")
                FirePropertyChanged("TabSupervisorVisibility")
                FirePropertyChanged("TabSettingsVisibility")
                FirePropertyChanged("TabMissedChatsVisibility")
                FirePropertyChanged("TabClosedChatsVisibility")
                If MyConnectedUser.RequirePasswordChange Then
                    ShowPasswordChangeWindow()
                End If
            End If
            FirePropertyChanged("SystemTrayToolTip")
            FirePropertyChanged("TabSitesVisibility")
            FirePropertyChanged("TabFilesVisibility")
            ' Each override takes the server's minutes only when they are above zero, and applies
            ' the on/off flag only when the resulting minutes are above zero. For example, local
            ' AutoAwayMins 10 and server minutes 0 with AutoAway True keep 10 minutes and enable
            ' auto-away. The timer is started here but never stopped.
            If MyConnectedUser.AutoAwayOverride Then
                If MyConnectedUser.AutoAwayMins > 0 Then AutoAwayMins = MyConnectedUser.AutoAwayMins
                If AutoAwayMins > 0 Then AutoAwayEnabled = MyConnectedUser.AutoAway
                If AutoAwayEnabled And AutoAwayTimer.IsEnabled = False Then AutoAwayTimer.Start()
            End If
            If MyConnectedUser.AutoLogOffOverride Then
                If MyConnectedUser.AutoLogOffMins > 0 Then AutoLogoutMins = MyConnectedUser.AutoLogOffMins
                If AutoLogoutMins > 0 Then AutoLogoutEnabled = MyConnectedUser.AutoLogOff
                If AutoLogoutEnabled And AutoAwayTimer.IsEnabled = False Then AutoAwayTimer.Start()
            End If
            If MyConnectedUser.PopupAlertsOverride Then
                ShowNotificationsVisitors = MyConnectedUser.PopupAlerts
            End If
            If MyConnectedUser.PopupChatWarningOverride Then
                ShowNotificationsChatWarning = MyConnectedUser.PopupChatWarning
            End If
            ShowSuggestions = MyConnectedUser.ShowSuggestions
            ' The locally saved default message is overwritten only when the server supplies a
            ' non-empty one.
            If String.IsNullOrEmpty(MyConnectedUser.DefaultChatMessage) = False Then
                My.Settings.DefaultMessage = MyConnectedUser.DefaultChatMessage
            End If
            ' The feedback button shows only when the app is not white-label and the user's
            ' HideFeedback is False.
            If AppIsWhiteLabel = False And MyConnectedUser.HideFeedback = False Then
                btnFeedback.Visibility = Visibility.Visible
            Else
                btnFeedback.Visibility = Visibility.Hidden
            End If
            btnSettings.Visibility = Visibility.Visible
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_MyUserUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' IsChangingPassword blocks a second dialog if MyUserUpdated fires again, and it is not reset
    ''' here. The dialog is modal, and when IsChangingPasswordCancelled is set after it closes, the
    ''' application shuts down.
    ''' </summary>
    Private Sub ShowPasswordChangeWindow()
        Try
            If IsChangingPassword Then Exit Sub
            IsChangingPassword = True
            Dim Dlg As New LoginChangePasswordWindow
            Dlg.WhosOn = WhosOn
            Dlg.Owner = Me
            Dlg.ShowDialog()
            If IsChangingPasswordCancelled Then
                ShutDown()
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowPasswordChangeWindow", "")
        End Try
    End Sub
    ''' <summary>
    ''' Before login, with a login view present, the message goes on the login view and the login
    ''' button is re-enabled so the user can try again. Otherwise the message appears in the message
    ''' bar. Exceptions are swallowed.
    ''' </summary>
    Private Sub WhosOn_UserMessageReceived(sender As Object, e As String) Handles WhosOn.UserMessageReceived
        Try
            If IsLoggedIn = False And LoginView IsNot Nothing Then
                LoginView.LoginMessage = e
                LoginView.btnLogin.IsEnabled = True
            Else
                ShowApplicationMessageBar(e, False, "", "")
            End If
        Catch
        End Try
    End Sub
    Private Sub WhosOn_UserErrorMessageReceived(sender As Object, e As String) Handles WhosOn.UserErrorMessageReceived
        ShowApplicationMessageBar(e, False, "", "")
    End Sub
    ''' <summary>
    ''' blnGracefullClose is set before Logout. If WhosOn_Disconnected then runs with
    ''' blnManualLogout still False and ConnectionFailed not set, it shows the server-closed text
    ''' instead of the lost-connection text.
    ''' </summary>
    Private Sub WhosOn_ServerClosedSession(sender As Object, e As EventArgs) Handles WhosOn.ServerClosedSession
        Try
            If LoginView IsNot Nothing And IsLoggedIn = True Then LoginView.LoginMessage = TextString("txtLoginClosed", "The WhosOn Server has closed your session.", "", "", "")
            blnGracefullClose = True
            Logout(True)
            ShowMainWindow()
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ServerClosedSession", "")
        End Try
    End Sub
    ''' <summary>
    ''' Site changes are passed to UpdateSite, which handles the redraw.
    ''' </summary>
    Private Sub WhosOn_SiteUpdated(sender As Object, e As clsSite) Handles WhosOn.SiteUpdated
        Try
            UpdateSite(e)
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_SiteUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' Redraws the previous-chats list only when the list that arrived is for the selected site.
    ''' </summary>
    Private Sub WhosOn_ChatPreviousListReceived(sender As Object, e As clsSite) Handles WhosOn.ChatPreviousListReceived
        Try
            If SelectedSite IsNot Nothing Then
                If e Is SelectedSite Then SiteView.UpdatePreviousChatsView()
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ChatPreviousListReceieved", "")
        End Try
    End Sub
    ''' <summary>
    ''' Adds or updates the single previous chat in SiteView, again only for the selected site.
    ''' </summary>
    Private Sub WhosOn_ChatPreviousListSingleReceived(sender As Object, e As clsPreviousChat) Handles WhosOn.ChatPreviousListSingleReceived
        Try
            If SelectedSite IsNot Nothing Then
                If e.Site Is SelectedSite Then
                    SiteView.UpdatePreviousChatsSingle(e)
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ChatPreviousListSingleReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' Resolves the report's SiteKey to a site. A report for an unknown or unselected site is
    ''' dropped.
    ''' </summary>
    Private Sub WhosOn_ReportReceived(sender As Object, e As clsUserReportResultSet) Handles WhosOn.ReportReceived
        Try
            If SelectedSite IsNot Nothing Then
                Dim Site As clsSite = WhosOn.Sites(e.SiteKey)
                If Site IsNot Nothing Then
                    If Site Is SelectedSite Then
                        SiteView.UpdateReportView(e)
                    End If
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ReportReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' A search error is shown in a dialog with no cancel, and the search view is redrawn
    ''' afterwards either way.
    ''' </summary>
    Private Sub WhosOn_ChatSearchReceived(sender As Object, e As clsSite) Handles WhosOn.ChatSearchReceived
        Try
            If SelectedSite IsNot Nothing Then
                If Not e Is SelectedSite Then Exit Sub
                If SelectedSite.ChatSearchLastError.Length > 0 Then
                    AskForConfirmation(DefaultTextStrings.Search, SelectedSite.ChatSearchLastError, False)
                End If
                SiteView.UpdateChatSearchView()
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ChatSearchReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' The visit list is redrawn only for the selected site; data for other sites leaves the view
    ''' alone.
    ''' </summary>
    Private Sub WhosOn_VisitListReceived(sender As Object, e As clsSite) Handles WhosOn.VisitListReceived
        Try
            If SelectedSite IsNot Nothing Then
                If Not e Is SelectedSite Then Exit Sub
                SiteView.UpdateVisitListView()
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_VisitListReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' One previous chat can feed up to four consumers: the site view, the ticket window (refilled
    ''' and shown when its chat UID matches), each chat control showing that UID, and the
    ''' missed-chats list when its selected chat matches.
    ''' </summary>
    Private Sub WhosOn_ChatPreviousReceived(sender As Object, e As clsPreviousChat) Handles WhosOn.ChatPreviousReceived
        Try
            If SelectedSite IsNot Nothing Then
                If e.Site Is SelectedSite Then SiteView.UpdatePreviousChat(e)
            End If
            If TicketSubmitWindow IsNot Nothing Then
                If TicketSubmitWindow.ThisPreviousChat IsNot Nothing Then
                    If TicketSubmitWindow.ThisPreviousChat.ChatUID = e.ChatUID Then
                        TicketSubmitWindow.Fill()
                        TicketSubmitWindow.Show()
                    End If
                End If
            End If
            For Each ChatControl As ChatUserControl In ChatControlsList
                If ChatControl.PreviousChatSelectedChatUID = e.ChatUID Then
                    ChatControl.UpdatePreviousChat(e)
                End If
            Next
            If MissedChatsListView.SelectedMissedChat IsNot Nothing Then
                If MissedChatsListView.SelectedMissedChat.ChatUID = e.ChatUID Then
                    MissedChatsListView.UpdatePreviousChat(e)
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ChatPreviousReceived", "")
        End Try
    End Sub
    ''' <summary>
    ''' Matches on SiteKey rather than on the site object, because the detail carries only the key.
    ''' </summary>
    Private Sub WhosOn_VisitListDetailUpdated(sender As Object, e As clsVisitList) Handles WhosOn.VisitListDetailUpdated
        Try
            If SelectedSite IsNot Nothing Then
                If e.SiteKey = SelectedSite.SiteKey Then
                    SiteView.UpdateVisitListDetail(e)
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_VisitListDetailUpdated", "")
        End Try
    End Sub
    ''' <summary>
    ''' The integer status passed with the event is not used; ShowStatus draws whatever the current
    ''' status is.
    ''' </summary>
    Private Sub WhosOn_MyStatusChanged(sender As Object, e As Integer) Handles WhosOn.MyStatusChanged
        Try
            ShowStatus()
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_MyStatusChanged", "")
        End Try
    End Sub
    ''' <summary>
    ''' Redraws the chatting-visitors list, then refreshes every open chat control so each one
    ''' reflects the updated visitor data.
    ''' </summary>
    Private Sub WhosOn_ChattingVisitorsUpdated(sender As Object, e As EventArgs) Handles WhosOn.ChattingVisitorsUpdated
        Try
            UpdateChattingVisitors(Nothing)
            For Each Chat As ChatUserControl In ChatControlsList
                Chat.Refresh()
            Next
        Catch ex As Exception
            Globals.SystemError("MainWindow.WhosOn_ChattingVisitorsUpdated", "")
        End Try
    End Sub
End Class
