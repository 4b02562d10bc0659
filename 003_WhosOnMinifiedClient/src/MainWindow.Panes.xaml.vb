' Drives the main window's pane layout: which list sits in the docked list column or in its popup,
' what the chat panel shows, and how changed options are applied. Tab choice is held in the
' CurrentTab string. SetTabContent maps it to a list view and a right-hand pane, and ShowListView
' decides from the window width whether that list is docked or shown in a popup. Chat views are
' cached in ChatControlsList and found by reference to their chatting visitor; clearing a view's
' visitor marks it closed so CloseChatControls can drop it. ShowChatPane may change CurrentTab,
' and TabChangerTimer then selects the matching tab on a later tick.
Imports C1.WPF

Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Deployment.Application
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports WhosOn.Assets

Imports Lorlaro.WhosOn.Office365

Imports WhosOnMinifiedClient.Audio
Imports WhosOnClientCore
Imports WhosOnFastviewer

Imports WpfColorFontDialog

Imports Xceed.Wpf.Toolkit

Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Re-applies the theme and refreshes each list and view that exists. It then copies
    ''' My.Settings into window fields, Globals and the WhosOn object, and lets per-user overrides
    ''' on Globals.MyConnectedUser replace some of those values. Finally it sends a key=value
    ''' summary to the server when connected. Any exception is reported under this method's name,
    ''' and the rest of the update is skipped.
    ''' </summary>
    Public Sub OptionsUpdated()
        Try
            SetTheme()
            If OperatorsListView IsNot Nothing Then
                UpdateOperators()
            End If
            If ChattingVisitorsListView IsNot Nothing Then
                UpdateChattingVisitors(Nothing)
            End If
            If SitesListView IsNot Nothing Then
                UpdateSites()
            End If
            If SettingsMenu IsNot Nothing Then
                SettingsMenu.Refresh()
            End If
            If SiteView IsNot Nothing AndAlso Globals.SelectedSite IsNot Nothing Then
                SiteView.FillSite()
            End If

            ' Collects one Name=Value line per reported option. The text goes to
            ' WhosOn.OperatorSetOptions at the end, so a setting added here is also reported
            ' there.
            Dim sbOptions As New StringBuilder

            ShowTabContent()

            AutoAwayEnabled = My.Settings.AutoAway
            AutoAwayMins = My.Settings.AutoAwayMins
            AutoLogoutEnabled = My.Settings.AutoLogout
            AutoLogoutMins = My.Settings.AutoLogoutMins
            AutoLogoutOnLock = My.Settings.LogoutOnLock

            sbOptions.AppendLine("Theme=" & My.Settings.Theme.ToString())
            sbOptions.AppendLine("AutoAwayEnabled=" & AutoAwayEnabled.ToString())
            sbOptions.AppendLine("AutoAwayMins=" & AutoAwayMins.ToString())
            sbOptions.AppendLine("AutoLogoutEnabled=" & AutoLogoutEnabled.ToString())
            sbOptions.AppendLine("AutoLogoutMins=" & AutoLogoutMins.ToString())

            ShowNotifications = My.Settings.ShowNotifications
            ' The chat-warning popup flag starts out equal to the general notifications setting.
            ' It only differs when the connected user has a chat-warning override further down.
            ShowNotificationsChatWarning = ShowNotifications
            ShowNotificationsVisitors = My.Settings.ShowVisitorNotifications
            Globals.CannedResponsesAlwaysOpen = My.Settings.CannedResponsesVisible
            Globals.ShowEmoji = True
            Globals.ShowOtherUsersActiveChats = My.Settings.ShowOtherUsersActiveChats
            Globals.ShowOperatorStatusGroups = My.Settings.GroupOperators
            Globals.ShowOperatorsWhenOffline = My.Settings.ShowOffLineTeam

            sbOptions.AppendLine("ShowNotifications=" & My.Settings.ShowNotifications.ToString())
            sbOptions.AppendLine("ShowNotificationsVisitors=" & My.Settings.ShowVisitorNotifications.ToString())
            sbOptions.AppendLine("ShowOtherUsersChats=" & My.Settings.ShowOtherUsersActiveChats.ToString())

            ' A non-empty default chat message on the connected user replaces the greeting in
            ' My.Settings before the greeting is handed to WhosOn.
            If Not String.IsNullOrEmpty(Globals.MyConnectedUser.DefaultChatMessage) Then
                My.Settings.DefaultMessage = Globals.MyConnectedUser.DefaultChatMessage
            End If
            WhosOn.OperatorGreeting = My.Settings.DefaultMessage
            WhosOn.OperatorTransferMessage = My.Settings.DefaultTransferMessage
            WhosOn.OperatorToOperatorChatCacheDays = My.Settings.OperatorChatCacheDays
            WhosOn.OperatorLanguage = My.Settings.MyLanguage

            sbOptions.AppendLine("UILang=" & My.Settings.MyLanguage)
            sbOptions.AppendLine("Greeting=" & My.Settings.DefaultMessage)
            sbOptions.AppendLine("TransferMessage=" & My.Settings.DefaultTransferMessage)

            Globals.ListenModeActive = My.Settings.SupervisorMode
            blnToolbarSmall = My.Settings.ToolbarSmall
            WhosOn.OperatorListenMode = Globals.ListenModeActive

            sbOptions.AppendLine("ListenModeActive=" & My.Settings.SupervisorMode.ToString())

            Globals.Office365Enabled = My.Settings.Office365Enabled
            Globals.Office365Username = My.Settings.Office365UserName
            Globals.Office365Password = My.Settings.Office365Password
            Globals.Office365URL = My.Settings.Office365URL
            Globals.Office365SaveChats = My.Settings.Office365SaveChats
            Globals.Office365SaveChatsToFolderID = My.Settings.Office365SaveChatsToFolderID
            ' DecryptString is called only for a non-empty value, so an empty password stays
            ' empty.
            If Globals.Office365Password.Length > 0 Then
                Globals.Office365Password = WhosOnClientCore.Globals.StringEncryptor.DecryptString(Globals.Office365Password)
            End If
            Globals.Office365CCSentTrancripts = My.Settings.Office365CCSentTranscripts

            ' A zero or negative minute count disables the feature whatever the checkbox says; for
            ' example, AutoAway on with AutoAwayMins 0 ends up disabled. One timer serves both
            ' auto-away and auto-logout, so it runs if either one is still enabled.
            If AutoAwayMins <= 0 Then
                AutoAwayEnabled = False
            End If
            If AutoLogoutMins <= 0 Then
                AutoLogoutEnabled = False
            End If
            If AutoAwayEnabled Or AutoLogoutEnabled Then
                AutoAwayTimer.Start()
            Else
                AutoAwayTimer.Stop()
            End If

            ' Per-user overrides replace the local auto-away and auto-logout values after the
            ' timer decision above. These branches can only start the timer; they never stop it.
            If Globals.MyConnectedUser.AutoAwayOverride Then
                AutoAwayEnabled = Globals.MyConnectedUser.AutoAway
                AutoAwayMins = Globals.MyConnectedUser.AutoAwayMins
                If AutoAwayEnabled And Not AutoAwayTimer.IsEnabled Then
                    AutoAwayTimer.Start()
                End If
            End If
            If Globals.MyConnectedUser.AutoLogOffOverride Then
                AutoLogoutEnabled = Globals.MyConnectedUser.AutoLogOff
                AutoLogoutMins = Globals.MyConnectedUser.AutoLogOffMins
                If AutoLogoutEnabled And Not AutoAwayTimer.IsEnabled Then
                    AutoAwayTimer.Start()
                End If
            End If
            If Globals.MyConnectedUser.PopupAlertsOverride Then
                ShowNotificationsVisitors = Globals.MyConnectedUser.PopupAlerts
            End If
            If Globals.MyConnectedUser.PopupChatWarningOverride Then
                ShowNotificationsChatWarning = Globals.MyConnectedUser.PopupChatWarning
            End If
            Globals.ShowSuggestions = Globals.MyConnectedUser.ShowSuggestions

            ' Refills the open chat so that option changes show in it. This is skipped when there
            ' is no chat view or no visitor attached to it.
            If Globals.SelectedChatView IsNot Nothing AndAlso Globals.SelectedChatView.ThisChattingVisitor IsNot Nothing Then
                Globals.SelectedChatView.FillChat()
            End If
            If OperatorsListView IsNot Nothing Then
                OperatorsListView.SetGrouping()
            End If

            ' Raises change notifications so that bound layout and theme properties are read
            ' again.
            FirePropertyChanged("TabSupervisorVisibility")
            FirePropertyChanged("ToolbarWidth")
            FirePropertyChanged("ToolbarHeight")
            FirePropertyChanged("ToolbarIconSize")
            FirePropertyChanged("ToolbarTextVisibility")
            FirePropertyChanged("ListViewMargin")
            FirePropertyChanged("NewsButtonBackColor")
            FirePropertyChanged("NewsButtonForeColor")
            FirePropertyChanged("ThemeTitleBackground")
            FirePropertyChanged("CanvasListMargin")

            ' The option summary is sent only while connected; otherwise the settings take effect
            ' locally only.
            If WhosOn.IsConnected Then
                WhosOn.OperatorSetOptions(sbOptions.ToString())
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.OptionsUpdated", "")
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the settings as they are and only restores the normal list and chat panes.
    ''' </summary>
    Public Sub OptionsCancelled()
        ShowTabContent()
    End Sub

    ''' <summary>
    ''' Recomputes the list layout for the current width, which also fills the tab content. It then
    ''' marks the panes active and makes the chat panel visible again.
    ''' </summary>
    Private Sub ShowTabContent()
        Try
            ShowListView(False)
            PanesActive = True
            PanelChat.Visibility = Visibility.Visible
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowTabContent", "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps CurrentTab to the list view and the right-hand pane to show. An empty CurrentTab counts
    ''' as the chats tab and also selects that tab. List-based tabs put their list into the popup
    ''' when ListViewHidden is set, and into the docked PanelList otherwise. The missed, files,
    ''' canned-responses and supervisor tabs each have their own view, and an unknown tab name shows
    ''' nothing new.
    ''' </summary>
    Private Sub SetTabContent()
        Try
            If CurrentTab.Length = 0 Then
                TabChats.IsSelected = True
            End If
            Select Case CurrentTab
                Case "TabChats", ""
                    If ListViewHidden Then
                        SetPanelListPopupContent(ChattingVisitorsListView)
                    Else
                        PanelList.Content = ChattingVisitorsListView
                    End If
                    ShowChatPane()
                Case "TabClosed"
                    If ListViewHidden Then
                        SetPanelListPopupContent(ClosedChatsListView)
                    Else
                        PanelList.Content = ClosedChatsListView
                    End If
                    ShowChatPane()
                Case "TabMissed"
                    ShowMissedChatsView()
                Case "TabFiles"
                    ShowFilesView()
                Case "TabTeam"
                    If ListViewHidden Then
                        SetPanelListPopupContent(OperatorsListView)
                    Else
                        PanelList.Content = OperatorsListView
                    End If
                    ShowChatPane()
                Case "TabSites"
                    If ListViewHidden Then
                        SetPanelListPopupContent(SitesListView)
                    Else
                        PanelList.Content = SitesListView
                    End If
                    ShowSitePane()
                Case "TabCannedResponses"
                    ShowCannedResponses()
                Case "TabSupervisor"
                    ShowSupervisorView()
            End Select
            ' Whichever tab is shown, the settings and feedback toggle buttons are cleared
            ' afterwards.
            If btnSettings.IsChecked Then
                btnSettings.IsChecked = False
            End If
            If btnFeedback.IsChecked Then
                btnFeedback.IsChecked = False
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.SetTabContent", "")
        End Try
    End Sub

    ''' <summary>
    ''' Errors are ignored here. The list is placed in the popup first, and then the popup is shown.
    ''' </summary>
    Private Sub SetPanelListPopupContent(Content As Object)
        On Error Resume Next
        PanelListPopup.Content = Content
        ShowGridPopupList()
    End Sub

    ''' <summary>
    ''' Selects the tab item named by CurrentTab. Empty selects the chats tab, an unknown name
    ''' selects nothing, and exceptions are swallowed.
    ''' </summary>
    Private Sub SelectCurrentTab()
        Try
            Select Case CurrentTab
                Case "TabChats", ""
                    TabChats.IsSelected = True
                Case "TabClosed"
                    TabClosed.IsSelected = True
                Case "TabMissed"
                    TabMissed.IsSelected = True
                Case "TabFiles"
                    TabFiles.IsSelected = True
                Case "TabTeam"
                    TabTeam.IsSelected = True
                Case "TabSites"
                    TabSites.IsSelected = True
                Case "TabSupervisor"
                    TabSupervisor.IsSelected = True
                Case "TabCannedResponses"
                    TabCannedResponses.IsSelected = True
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares the window width with ListViewHideAtWidth. Below it, the docked border collapses
    ''' and ListViewHidden is set, so SetTabContent routes the list to the popup. At or above it,
    ''' the border is shown and the popup is emptied. When ForResize is set, SetTabContent is called
    ''' only if the docked state actually changed.
    ''' </summary>
    Private Sub ShowListView(Optional ForResize As Boolean = False)
        On Error Resume Next
        Dim blnContentSet As Boolean
        If Me.Width < ListViewHideAtWidth Then
            ' The missed, supervisor and files tabs leave the border untouched and only record the
            ' flag. Without ForResize their content is still refreshed.
            If TabMissed.IsSelected Or TabSupervisor.IsSelected Or TabFiles.IsSelected Then
                ListViewHidden = True
                If Not ForResize Then
                    SetTabContent()
                End If
                Exit Sub
            End If
            ' Acts only on the change from visible to collapsed. PanelList is cleared because a
            ' WPF element can have only one parent, and the same list control is about to be
            ' placed in the popup.
            If BorderListView.Visibility = Visibility.Visible Then
                FirePropertyChanged("ListViewWidth")
                BorderListView.Visibility = Visibility.Collapsed
                ListViewHidden = True
                PanelList.Content = Nothing
                SetTabContent()
                ' Marks the content as already set so the check at the end does not call
                ' SetTabContent a second time.
                blnContentSet = True
            End If
        Else
            If TabMissed.IsSelected Or TabSupervisor.IsSelected Or TabFiles.IsSelected Then
                ListViewHidden = False
                If Not ForResize Then
                    SetTabContent()
                End If
                Exit Sub
            End If
            If BorderListView.Visibility = Visibility.Collapsed Then
                FirePropertyChanged("ListViewWidth")
                BorderListView.Visibility = Visibility.Visible
                ' Empties the popup first so the list control is free to be docked back into
                ' PanelList.
                PanelListPopup.Content = Nothing
                ListViewHidden = False
                SetTabContent()
                blnContentSet = True
            End If
            ListViewHidden = False
        End If
        ' Example: a normal call at full width, with the border already visible, sets nothing
        ' above, so the content is filled here. During a resize nothing happens unless the state
        ' changed.
        If Not ForResize And Not blnContentSet Then
            SetTabContent()
        End If
    End Sub

    ''' <summary>
    ''' Builds the placeholder shown in the chat panel when no chat is selected: a large symbol-font
    ''' glyph above a caption, centred on the theme's chat background. It is rebuilt on each call so
    ''' theme changes are picked up, and exceptions are swallowed.
    ''' </summary>
    Private Sub SetTheme()
        Try
            ChatBackground.BorderThickness = New Thickness(0)
            ChatBackground.Background = CType(Globals.MyTheme.Resource("ThemeChatBackground"), Brush)

            Dim stackNoChat As New StackPanel
            stackNoChat.VerticalAlignment = VerticalAlignment.Center
            stackNoChat.HorizontalAlignment = HorizontalAlignment.Center

            Dim txtIcon As New TextBlock
            txtIcon.FontFamily = Globals.MyTheme.SymbolFontFamilyLight
            txtIcon.Foreground = CType(Globals.MyTheme.Resource("ThemeChatViewSeparator"), Brush)
            ' The glyph is given as a hexadecimal code point, which is parsed to an integer and
            ' turned into its character.
            txtIcon.Text = CStr(ChrW(Convert.ToInt32("f075", 16)))
            txtIcon.FontSize = 90
            txtIcon.HorizontalAlignment = HorizontalAlignment.Center
            stackNoChat.Children.Add(txtIcon)

            Dim txtNoChat As New TextBlock
            txtNoChat.Text = Globals.TextString("txtNoActiveChats", "No Active Chat", "", "", "")
            txtNoChat.FontFamily = Globals.MyTheme.ChatFontFamily
            txtNoChat.Foreground = CType(Globals.MyTheme.TextColorGray, Brush)
            txtNoChat.FontWeight = FontWeights.Medium
            txtNoChat.HorizontalAlignment = HorizontalAlignment.Center
            txtNoChat.Margin = New Thickness(0, 10, 0, 0)
            stackNoChat.Children.Add(txtNoChat)

            ChatBackground.Child = stackNoChat
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Startup runs in this order: tray icon, restored window position, then the initial list state
    ''' from the restored width, so the first layout already knows whether the list is hidden. The
    ''' placeholder is built before Show so the chat panel is not empty on first display. WebView2
    ''' detection comes next, and WindowStateChanged runs last.
    ''' </summary>
    Private Sub Start()
        Try
            SystemTray.Icon = My.Resources.AppIcon

            WindowPosition.Initialize()

            If WindowPosition.Width < ListViewHideAtWidth Then
                ListViewHidden = True
            End If

            SetTheme()

            Show()

            Try
                ' An empty version string or a runtime-not-found exception means no WebView2
                ' runtime is installed. Any other exception here is swallowed, and the browser
                ' environment is then left unset.
                Dim webView2Build As String = Microsoft.Web.WebView2.Core.CoreWebView2Environment.GetAvailableBrowserVersionString(Nothing, Nothing)
                If String.IsNullOrEmpty(webView2Build) Then
                    Globals.WebView2Missing = True
                Else
                    ' Creates the browser environment with its user data folder under the temp
                    ' path, named after the running assembly. The continuation may run off the UI
                    ' thread, so StartBrowserLoad is dispatched back through the application
                    ' dispatcher.
                    Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(Nothing, Path.Combine(Path.GetTempPath(), Assembly.GetExecutingAssembly().GetName().Name), Nothing).ContinueWith(
                        Sub(L As Task(Of Microsoft.Web.WebView2.Core.CoreWebView2Environment))
                            Globals.WebView2Environment = L.Result
                            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                           StartBrowserLoad()
                                                                       End Sub)
                        End Sub)
                End If
            Catch ex As Microsoft.Web.WebView2.Core.WebView2RuntimeNotFoundException
                Globals.WebView2Missing = True
            Catch
            End Try

            WindowStateChanged()

        Catch ex As Exception
            Globals.SystemError("MainWindow.New", "")
        End Try

    End Sub

    ''' <summary>
    ''' Detaching the visitor from the selected view is what marks that view closed. It must happen
    ''' before CloseChatControls, which removes every view whose visitor is Nothing. The panel then
    ''' falls back to the placeholder and the follow window is hidden.
    ''' </summary>
    Private Sub CloseChatPane()
        Try
            If Globals.SelectedChatView IsNot Nothing Then
                Globals.SelectedChatView.ThisChattingVisitor = Nothing
            End If
            CloseChatControls()
            PanelChat.Content = ChatBackground
            HideFollowWindow()
        Catch ex As Exception
            Globals.SystemError("MainWindow.CloseChatPane", "")
        End Try
    End Sub

    ''' <summary>
    ''' With no selected skill, the chat panel is left unchanged.
    ''' </summary>
    Private Sub ShowSkillPane()
        If Globals.SelectedSkill IsNot Nothing Then
            PanelChat.Content = Me.SkillUserControl
        End If
    End Sub

    ''' <summary>
    ''' Shows the view for Globals.SelectedChat, creating it if needed, and moves CurrentTab to the
    ''' tab that owns that chat. Focus is forced whenever the panel switches to a different view;
    ''' otherwise it is set only when SetFocus is passed. With no selected chat the placeholder is
    ''' shown instead.
    ''' </summary>
    Private Sub ShowChatPane(Optional SetFocus As Boolean = False)
        Try
            If Globals.SelectedChat IsNot Nothing Then
                Globals.SelectedChatView = FindSelectedChatViewControl()
                If Globals.SelectedChatView IsNot Nothing Then
                    If PanelChat.Content IsNot Globals.SelectedChatView Then
                        PanelChat.Content = Globals.SelectedChatView
                        SetFocus = True
                    End If
                    If SetFocus Then
                        Globals.SelectedChatView.SetFocus()
                    End If
                End If
                HideGridPopupListIfNarrow()
                ' Another operator's chat belongs to the team tab, a closed chat to the closed
                ' tab, and any other chat to the chats tab. Only CurrentTab is set here; the tab
                ' item itself is selected later by TabChangerTimer. Example: picking a closed chat
                ' while on TabChats sets CurrentTab to TabClosed and starts the timer.
                If Globals.SelectedChat.IsOtherOperator Then
                    HideFollowWindow()
                    If CurrentTab <> "TabTeam" Then
                        CurrentTab = "TabTeam"
                        TabChangerTimer.Start()
                    End If
                ElseIf Globals.SelectedChat.Chat.IsClosed Then
                    If CurrentTab <> "TabClosed" Then
                        CurrentTab = "TabClosed"
                        TabChangerTimer.Start()
                    End If
                ElseIf CurrentTab <> "TabChats" Then
                    CurrentTab = "TabChats"
                    TabChangerTimer.Start()
                End If
            Else
                PanelChat.Content = ChatBackground
                HideFollowWindow()
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.ShowChatPane", "")
        End Try
    End Sub

    ''' <summary>
    ''' The timer is one-shot, and the tick selects only the chats, closed, team and sites tabs.
    ''' </summary>
    Private Sub TabChangerTimer_Tick(sender As Object, e As EventArgs) Handles TabChangerTimer.Tick
        Try
            TabChangerTimer.Stop()
            Select Case CurrentTab
                Case "TabChats"
                    ' Selection is set only when it differs, so a tab that is already showing is
                    ' not selected again.
                    If Not TabChats.IsSelected Then
                        TabChats.IsSelected = True
                    End If
                Case "TabClosed"
                    If Not TabClosed.IsSelected Then
                        TabClosed.IsSelected = True
                    End If
                Case "TabTeam"
                    If Not TabTeam.IsSelected Then
                        TabTeam.IsSelected = True
                    End If
                Case "TabSites"
                    If Not TabSites.IsSelected Then
                        TabSites.IsSelected = True
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached view whose visitor is the same object as Globals.SelectedChat, refreshing
    ''' it first. If none matches, a new view is built, given WhosOn, started and cached, so later
    ''' calls reuse it. Returns Nothing when no chat is selected or when an error is reported.
    ''' </summary>
    Private Function FindSelectedChatViewControl() As ChatUserControl
        Dim blnFound As Boolean
        Try
            Dim chatView As ChatUserControl = Nothing
            If Globals.SelectedChat IsNot Nothing Then
                For Each chatView In ChatControlsList
                    If chatView.ThisChattingVisitor IsNot Nothing AndAlso chatView.ThisChattingVisitor Is Globals.SelectedChat Then
                        blnFound = True
                        chatView.Refresh()
                        Return chatView
                    End If
                Next
                If Not blnFound Then
                    chatView = New ChatUserControl
                    chatView.ThisChattingVisitor = Globals.SelectedChat
                    chatView.WhosOn = WhosOn
                    chatView.Start()
                    ChatControlsList.Add(chatView)
                End If
            End If
            Return chatView
        Catch ex As Exception
            Globals.SystemError("MainWindow.FindSelectedChatViewControl", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Goes through FindSelectedChatViewControl, so a view is created for the selected chat if none
    ''' exists yet before its lines are cleared. Errors are ignored.
    ''' </summary>
    Private Sub ClearLinesForSelectedChatViewControl()
        Try
            Dim chatView As ChatUserControl = FindSelectedChatViewControl()
            If chatView IsNot Nothing Then
                chatView.ClearLines()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Matches by reference, not by value. Passing Nothing returns the first closed view, because
    ''' closed views hold no visitor.
    ''' </summary>
    Private Function FindChatViewControl(ThisChattingVisitor As clsChattingVisitor) As ChatUserControl
        Try
            For Each chatView As ChatUserControl In ChatControlsList
                If chatView.ThisChattingVisitor Is ThisChattingVisitor Then
                    Return chatView
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Globals.SystemError("MainWindow.FindChatViewControl", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the view whose visitor's OperatorInLineChatWith is the given object, compared by
    ''' reference, or Nothing if no view matches.
    ''' </summary>
    Private Function FindInLineChatWithOperator(ThisChattingVisitor As clsChattingVisitor) As ChatUserControl
        Try
            For Each chatView As ChatUserControl In ChatControlsList
                If chatView.ThisChattingVisitor.OperatorInLineChatWith IsNot Nothing AndAlso chatView.ThisChattingVisitor.OperatorInLineChatWith Is ThisChattingVisitor Then
                    Return chatView
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Globals.SystemError("MainWindow.FindInLineChatWithOperator", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes every cached view that has no visitor. The list is scanned again after each removal
    ''' rather than removed from inside a For Each, which would break the enumeration. Example with
    ''' three closed views: three removals, then the fourth scan finds none and the loop ends with
    ''' intCount at 3. The loop also stops if Remove fails or after 101 passes.
    ''' </summary>
    Private Sub CloseChatControls()
        Dim closedControl As ChatUserControl
        Dim intCount As Integer
        Try
            closedControl = FindClosedChatControl()
            If closedControl IsNot Nothing Then
                Do
                    If ChatControlsList.Remove(closedControl) Then
                        closedControl = Nothing
                        closedControl = FindClosedChatControl()
                    Else
                        closedControl = Nothing
                    End If
                    intCount += 1
                Loop Until closedControl Is Nothing Or intCount > 100
            End If
        Catch ex As Exception
            Globals.SystemError("MainWindow.CloseChatControls", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first cached view whose visitor has been cleared, or Nothing.
    ''' </summary>
    Private Function FindClosedChatControl() As ChatUserControl
        Try
            For Each chatView As ChatUserControl In ChatControlsList
                If chatView.ThisChattingVisitor Is Nothing Then
                    Return chatView
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Globals.SystemError("MainWindow.FindClosedChatControl", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Errors are ignored, and nothing happens when no follow browser exists.
    ''' </summary>
    Private Sub HideFollowWindow()
        On Error Resume Next
        If Globals.FollowBrowser IsNot Nothing Then
            Globals.FollowBrowser.Hide()
        End If
    End Sub

End Class
