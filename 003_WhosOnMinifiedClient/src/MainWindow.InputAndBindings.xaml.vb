' Tracks user activity, routes keyboard shortcuts and exposes the read-only properties that the
' window's bindings use for toolbar sizing, tab visibility, notification circles, the news button
' and a message bar. Bindings see a new value only when FirePropertyChanged is raised with the
' property's name, as NewsUpdated and the message bar setters do. CheckForUpdates offers an
' "Update" button on the message bar. Clicking it starts a short DispatcherTimer whose tick calls
' InstallUpdate, and the "Close" button that follows shuts the application down. CheckForUpdates
' always ends by calling CheckNewsFeed, which either reuses cached feed XML from settings or asks
' WhosOn to fetch news, which WhosOn_NewsUpdated then handles. LoadStringResource picks the UI
' language and sets the full toolbar width that ToolbarWidth reports.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports WhosOnClientCore

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns the pointer position in screen coordinates. blnInMouseGet stays set while the window
    ''' holds capture so that MainWindow_PreviewMouseMove returns early. If anything throws, the
    ''' flag is reset and the function returns the default Point (0,0).
    ''' </summary>
    Private Function MousePosition() As System.Windows.Point
        Try
            blnInMouseGet = True
            Mouse.Capture(Me)
            Dim pos = Me.PointToScreen(Mouse.GetPosition(Me))
            Mouse.Capture(Nothing)
            blnInMouseGet = False
            Return pos

        Catch
            blnInMouseGet = False
        End Try
    End Function
    ''' <summary>
    ''' Preview events tunnel from the window down, so a click anywhere in the window counts as
    ''' activity before any child control handles it. Both inactivity timestamps are reset, and if
    ''' AutoAwayActive is set the status goes back to Available.
    ''' </summary>
    Private Sub MainWindow_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        On Error Resume Next
        LastActiveForAutoAway = Now
        LastActiveForAutoLogout = Now

        If AutoAwayActive Then
            SetMyStatus(WhosOnStatuses.Available)
        End If

    End Sub

    ''' <summary>
    ''' Same activity bookkeeping as the mouse handler, applied to any key press in the window.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        On Error Resume Next
        LastActiveForAutoAway = Now
        LastActiveForAutoLogout = Now
        If AutoAwayActive Then
            SetMyStatus(WhosOnStatuses.Available)
        End If

    End Sub
    Private Sub MainWindow_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles Me.PreviewMouseMove

        ' If the mouse is currently being captured by this window during a MousePosition() call,
        ' we can ignore mouse moves, otherwise we'd get stack overflows

        Try
            If blnInMouseGet Then Return


            ' Real movement counts as activity for both the auto-away and auto-logout timestamps.
            LastActiveForAutoAway = Now
            LastActiveForAutoLogout = Now
            If blnStatusPopupOpen Then
                ' The status popup closes once the pointer is over none of the status canvas, the
                ' tab strip scroller or the chat tab. And evaluates all three checks without
                ' short-circuiting.
                If Not CanvasStatus.IsMouseOver And Not TabsScrollViewer.IsMouseOver And Not TabChats.IsMouseOver Then
                    HideStatusMenu()
                    SelectCurrentTab()
                End If
            End If

        Catch
            'do nothing
        End Try

    End Sub


    ''' <summary>
    ''' Handles Tab for chat navigation, swallows Alt+numeric-keypad presses and maps Alt shortcuts
    ''' to tabs, settings, logout and status changes. Keys it acts on are marked Handled so they go
    ''' no further.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        On Error Resume Next
        If e.Key = Key.Tab Then
            Dim blnBackwards As Boolean
            ' Modifiers must equal Shift exactly, so Ctrl+Shift+Tab moves forward like plain Tab.
            If e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then blnBackwards = True

            If TabChats.IsSelected Then
                ' change chat tabs on Tab key if chatting tab is active
                If SelectNextActiveChat(blnBackwards) Then
                    ' switch actve chat
                    e.Handled = True
                    Exit Sub

                Else
                    ' When no other active chat can be selected, Tab returns focus to the current
                    ' chat view, but only if that view is the one shown in PanelChat. Otherwise
                    ' Tab keeps its normal focus movement.
                    If SelectedChatView IsNot Nothing Then
                        ' check if focus maybe on hidden messagebox
                        If PanelChat.Content Is SelectedChatView Then
                            ' if visible, focus to message typing field
                            SelectedChatView.Focus()
                            e.Handled = True
                        End If
                    End If

                End If
            End If
        End If

        ' An Alt+numeric-keypad press is marked handled and stops here, so it never reaches the
        ' shortcut mapping below.
        If e.Key = Key.NumPad0 OrElse e.Key = Key.NumPad1 OrElse e.Key = Key.NumPad2 OrElse _
                                e.Key = Key.NumPad3 OrElse e.Key = Key.NumPad4 OrElse e.Key = Key.NumPad5 OrElse _
                                e.Key = Key.NumPad6 OrElse e.Key = Key.NumPad7 OrElse e.Key = Key.NumPad8 OrElse _
                                e.Key = Key.NumPad9 Then
            If Keyboard.IsKeyDown(Key.LeftAlt) OrElse Keyboard.IsKeyDown(Key.RightAlt) Then
                e.Handled = True
                Exit Sub
            End If
        End If
        ' Requires Alt alone, so Ctrl+Alt or Alt+Shift combinations are ignored. While Alt is
        ' held, WPF reports the pressed key in SystemKey rather than Key, which is why the Select
        ' reads SystemKey.
        If e.KeyboardDevice.Modifiers = ModifierKeys.Alt Then
            Select Case e.SystemKey
                Case Key.C
                    If Not TabChats.IsSelected Then TabChats.IsSelected = True

                    ' Alt+C always brings the chat tab forward, but only opens a new chat when the
                    ' connected user has chat rights.
                    If MyConnectedUser.Rights.CanChat Then ChatClicked("")
                    e.Handled = True

                Case Key.O
                    ShowSettings()
                    e.Handled = True

                Case Key.X
                    Logout(False)
                    e.Handled = True

                Case Key.T
                    TabTeam.IsSelected = True
                    e.Handled = True

                Case Key.S
                    TabSites.IsSelected = True
                    e.Handled = True

                Case Key.M
                    ' Alt+M is consumed even when listen mode is off, so the key does nothing
                    ' rather than passing on.
                    If ListenModeActive Then TabSupervisor.IsSelected = True
                    e.Handled = True

                Case Key.H
                    TabClosed.IsSelected = True
                    e.Handled = True

                ' Alt+D and Alt+F stay unhandled when their tab is hidden, letting the keystroke
                ' continue to other handlers.
                Case Key.D
                    If TabMissed.IsVisible Then
                        TabMissed.IsSelected = True
                        e.Handled = True
                    End If

                Case Key.F
                    If TabFiles.IsVisible Then
                        TabFiles.IsSelected = True
                        e.Handled = True
                    End If

                ' The top-row digits 0 to 3 with Alt set the status directly: 0 Available, 1 Be
                ' Right Back, 2 Do Not Disturb, 3 Offline.
                Case Key.D0
                    SetMyStatus(WhosOnStatuses.Available)
                    e.Handled = True

                Case Key.D1
                    SetMyStatus(WhosOnStatuses.BeRightBack)
                    e.Handled = True

                Case Key.D2
                    SetMyStatus(WhosOnStatuses.DoNotDisturb)
                    e.Handled = True

                Case Key.D3
                    SetMyStatus(WhosOnStatuses.Offline)
                    e.Handled = True

            End Select

        End If

    End Sub


    Public ReadOnly Property LabelApplicationTitle As String
        Get
            Return AppTitle
        End Get
    End Property

    ''' <summary>
    ''' The full-size width comes from intToolbarWidth, which LoadStringResource sets per language.
    ''' Compact mode is a fixed 40. For example, German with the full toolbar gives 120, and
    ''' CanvasListMargin then indents the list canvas by 120.
    ''' </summary>
    Public ReadOnly Property ToolbarWidth As Integer
        Get
            If blnToolbarSmall = False Then
                Return intToolbarWidth
            Else
                Return 40
            End If
        End Get
    End Property

    Public ReadOnly Property CanvasListMargin As Thickness
        Get
            Return New Thickness(ToolbarWidth, 0, 0, 0)
        End Get
    End Property

    ''' <summary>
    ''' Height and icon size follow the same compact flag: 45 and 20 at full size, 22 and 16 when
    ''' compact.
    ''' </summary>
    Public ReadOnly Property ToolbarHeight As Integer
        Get
            If Not blnToolbarSmall Then
                Return 45
            Else
                Return 22
            End If
        End Get
    End Property

    Public ReadOnly Property ToolbarIconSize As Integer
        Get
            If Not blnToolbarSmall Then
                Return 20
            Else
                Return 16
            End If
        End Get
    End Property

    ''' <summary>
    ''' Labels under the toolbar icons collapse in compact mode, leaving icon-only buttons.
    ''' </summary>
    Public ReadOnly Property ToolbarTextVisibility As Windows.Visibility
        Get
            If Not blnToolbarSmall Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The chat circle shows when any chat is waiting or active. ChatCircleFill switches it to the
    ''' waiting colour only when a chat is waiting for this user.
    ''' </summary>
    Public ReadOnly Property ChatCircleVisibility As Windows.Visibility
        Get
            If WhosOn.ChattingVisitors.SomeWaitingOrActive Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property ChatCircleFill As Media.SolidColorBrush
        Get
            If WhosOn.ChattingVisitors.SomeWaitingForMe Then
                Return MyTheme.ChattingVisitorBorderWaiting
            Else
                Return MyTheme.MyStatusOnline
            End If
        End Get
    End Property

    Public ReadOnly Property ChatWrapUpWaitingCircleVisibility As Windows.Visibility
        Get
            If WhosOn.ClosedChats.SomeWaitingForWrapUp Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property OperatorCircleVisibility As Windows.Visibility
        Get
            If WhosOn.ConnectedUsers.SomeWaitingForMe Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property MissedChatsCircleVisibility As Windows.Visibility
        Get
            If WhosOn.MissedChats.AnyWaiting Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property
    ''' <summary>
    ''' The missed-chat circle uses the be-right-back status colour when any call-back is ready, and
    ''' the waiting colour otherwise.
    ''' </summary>
    Public ReadOnly Property MissedChatsCircleFill As Media.SolidColorBrush
        Get
            If WhosOn.MissedChats.AnyCallBacksReady Then
                Return MyTheme.MyStatusBeRightBack
            Else
                Return MyTheme.ChattingVisitorBorderWaiting
            End If
        End Get
    End Property

    Public ReadOnly Property ListViewWidth As Integer
        Get
            Return ListViewDefaultWidth
        End Get
    End Property

    ''' <summary>
    ''' Unlike CanvasListMargin, the left offset here is fixed at 80 or 40 and does not follow the
    ''' language-dependent width. The top offset is always 32.
    ''' </summary>
    Public ReadOnly Property ListViewMargin As Thickness
        Get
            If Not blnToolbarSmall Then
                Return New Thickness(80, 32, 0, 0)
            Else
                Return New Thickness(40, 32, 0, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' All four conditions must hold: a connected user, training rights, a supervisor or team
    ''' leader role, and the SupervisorMode setting switched on. If any is missing, including when
    ''' no user is connected yet, the tab collapses.
    ''' </summary>
    Public ReadOnly Property TabSupervisorVisibility As Windows.Visibility
        Get
            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.Rights.CanTrain Then
                    If MyConnectedUser.IsSupervisor OrElse MyConnectedUser.IsTeamLeader Then
                        If My.Settings.SupervisorMode Then Return Windows.Visibility.Visible
                    End If
                End If
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property TabSitesVisibility As Windows.Visibility
        Get
            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.Rights.CanViewSites Then Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Shown when the user has any of chat, admin or supervisor rights, WhosOnIs18Server is true
    ''' and the user can edit local settings. Or evaluates every right rather than short-circuiting.
    ''' </summary>
    Public ReadOnly Property TabFilesVisibility As Windows.Visibility
        Get
            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.Rights.CanChat Or MyConnectedUser.Rights.Admin Or MyConnectedUser.Rights.Supervisor Then
                    If WhosOnIs18Server Then
                        If MyConnectedUser.Rights.CanEditLocalSettings Then Return Windows.Visibility.Visible
                    End If
                End If
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property


    ''' <summary>
    ''' Canned responses need admin or supervisor rights plus WhosOnIs18Server; chat rights alone
    ''' are not enough.
    ''' </summary>
    Public ReadOnly Property TabCannedResponsesVisibility As Windows.Visibility
        Get
            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.Rights.Admin Or MyConnectedUser.Rights.Supervisor Then
                    If WhosOnIs18Server Then Return Windows.Visibility.Visible
                End If
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property TabMissedChatsVisibility As Windows.Visibility
        Get
            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.Rights.CanRespondToMissedChats Then
                    If WhosOnIs18Server Then Return Windows.Visibility.Visible
                End If
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property TabClosedChatsVisibility As Windows.Visibility
        Get
            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.Rights.CanChat Then Return Windows.Visibility.Visible
            End If
            Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Returned as text for the popup's placement binding. It follows the system menu drop
    ''' alignment so the status popup opens on the same side as system menus, and falls back to
    ''' "Right" if reading the setting throws.
    ''' </summary>
    Public ReadOnly Property StatusPopupPlacement As String
        Get
            Try
                If System.Windows.SystemParameters.MenuDropAlignment Then
                    Return "Left"
                Else
                    Return "Right"
                End If
            Catch
                Return "Right"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Checks a network (ClickOnce) deployment for a newer version at most once per run.
    ''' blnUpdatesChecked is set before the check and stays set even if the check fails. When a
    ''' newer version is found, the message bar offers a button whose action string is "Update".
    ''' </summary>
    Private Sub CheckForUpdates()

        Try
            If blnUpdatesChecked = False Then

                blnUpdatesChecked = True
                Dim info As Deployment.Application.UpdateCheckInfo = Nothing

                If Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
                    Dim AD As Deployment.Application.ApplicationDeployment = Deployment.Application.ApplicationDeployment.CurrentDeployment
                    Try
                        info = AD.CheckForDetailedUpdate()
                    Catch dde As Deployment.Application.DeploymentDownloadException
                        ' A download or state error abandons the check quietly. Exit Sub still
                        ' runs the outer Finally block, so the news feed is checked either way.
                        Exit Sub
                    Catch ioe As InvalidOperationException
                        Exit Sub
                    End Try
                    If info.UpdateAvailable Then
                        Dim ServerVersion As Version = Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion
                        Dim ClientVersion As Version = info.AvailableVersion
                        ' The message appears only when the available version is greater than the
                        ' currently running version.
                        If ClientVersion > ServerVersion Then
                            ShowApplicationMessageBar(TextString("txtUpdateAvailable", "An update is available (%VALUE%)", ClientVersion.ToString, "", ""), True, TextString("txtUpdateButton", "Install Update", "", "", ""), "Update")
                        End If
                    End If
                End If
            End If

        Catch
            'do nothing

        Finally
            ' Runs on every call, including when the update check was already done or failed, so
            ' news checking does not depend on update support.
            CheckNewsFeed()

        End Try

    End Sub

    ''' <summary>
    ''' Reached from UpdateTimer_Tick after the user clicks Update. It checks for an update again
    ''' before calling Update, then replaces the bar with a restart notice whose Close button shuts
    ''' down through btnMessageAction_Click. A download failure gives a network message; any other
    ''' error shows its description on the bar.
    ''' </summary>
    Private Sub InstallUpdate()
        Try
            If Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
                Dim AD As Deployment.Application.ApplicationDeployment = Deployment.Application.ApplicationDeployment.CurrentDeployment

                Try
                    If AD.CheckForDetailedUpdate.UpdateAvailable Then
                        AD.Update()

                        ShowApplicationMessageBar(TextString("txtUpdateInstalled", "%APPNAME% has been updated, please close and restart %APPNAME%.", "", "", ""),
                                                  True, TextString("lblClose", "Close", "", "", ""), "Close")

                        UpdateInstalled = True

                        ' reset newsfeed xml to enforce a reane in case the new version comes with an updated RSS or Atom feed XML
                        My.Settings.NewsFeedXML = ""

                    End If
                Catch dde As Deployment.Application.DeploymentDownloadException
                    ShowApplicationMessageBar(TextString("txtUpdateFailed", "Cannot install the latest version of %APPNAME%. Please check your network connection, or try again later.", "", "", ""))
                End Try
            End If
        Catch
            ShowApplicationMessageBar("InstallUpdate: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether to fetch news. White-label builds, and users whose feed override is set with
    ''' an empty feed, get no news button. Otherwise the cached XML and last-checked time from
    ''' settings are loaded into the feed. Then either a fresh fetch starts, or the cached unread
    ''' state is shown right away.
    ''' </summary>
    Private Sub CheckNewsFeed()
        Try
            If WhosOn Is Nothing Then Exit Sub
            If WhosOn.NewsFeed Is Nothing Then Exit Sub
            If AppIsWhiteLabel Then Exit Sub

            ' Clearing blnNewsFeedChecked and raising NewsButtonVisibility hides the button; that
            ' property applies the same empty-override test.
            If MyConnectedUser.RssFeedOverride AndAlso MyConnectedUser.RssFeed.Length = 0 Then
                blnNewsFeedChecked = False
                blnHasNews = False
                FirePropertyChanged("NewsButtonVisibility")
                Exit Sub
            End If

            WhosOn.NewsFeed.XML = My.Settings.NewsFeedXML
            WhosOn.NewsFeed.LastChecked = My.Settings.NewsFeedLastChecked

            If WhosOn.NewsFeed.NeedsRefresh Then
                ' The last-checked time is stored before the fetch starts. The fetched feed is
                ' processed in WhosOn_NewsUpdated.
                My.Settings.NewsFeedLastChecked = Now
                WhosOn.GetNews()
            Else
                blnNewsFeedChecked = True
                blnHasNews = WhosOn.NewsFeed.HasUnRead
                NewsUpdated()
            End If
        Catch
            SystemError("MainWindow.CheckNewsFeed", "")
        End Try

    End Sub
    ''' <summary>
    ''' Repeats the empty-override test, then caches the feed XML in settings so that the next
    ''' CheckNewsFeed can reuse it without fetching. It records whether anything is unread and
    ''' refreshes the news bindings.
    ''' </summary>
    Private Sub WhosOn_NewsUpdated(sender As Object, e As EventArgs) Handles WhosOn.NewsUpdated
        Try
            If AppIsWhiteLabel Then Exit Sub

            If MyConnectedUser IsNot Nothing Then
                If MyConnectedUser.RssFeedOverride AndAlso MyConnectedUser.RssFeed.Length = 0 Then
                    blnNewsFeedChecked = False
                    blnHasNews = False
                    FirePropertyChanged("NewsButtonVisibility")
                    Exit Sub
                End If
            End If

            My.Settings.NewsFeedXML = WhosOn.NewsFeed.XML

            blnHasNews = WhosOn.NewsFeed.HasUnRead
            blnNewsFeedChecked = True
            NewsUpdated()

        Catch
            'do nthing
        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets the four notifications go out even if the news view update fails.
    ''' Each name matches a property below, so bound controls re-read it.
    ''' </summary>
    Private Sub NewsUpdated()
        On Error Resume Next
        NewsView.Update()

        FirePropertyChanged("NewsButtonBackColor")
        FirePropertyChanged("NewsButtonHoverColor")
        FirePropertyChanged("NewsButtonForeColor")
        FirePropertyChanged("NewsButtonVisibility")
    End Sub

    Public ReadOnly Property NewsVisibility As Visibility
        Get
            If blnNewsVisible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    ''' <summary>
    ''' Visible only when a user is present without an empty feed override, the client is logged in,
    ''' a feed check has completed and the build is not white-label. Any exception collapses the
    ''' button.
    ''' </summary>
    Public ReadOnly Property NewsButtonVisibility As Visibility
        Get
            Try
                If MyConnectedUser IsNot Nothing Then
                    If MyConnectedUser.RssFeedOverride AndAlso MyConnectedUser.RssFeed.Length = 0 Then Return Visibility.Collapsed
                    If IsLoggedIn And blnNewsFeedChecked And AppIsWhiteLabel = False Then Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            Catch
                Return Visibility.Collapsed
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unread news switches the button to yellow with black text and a lighter yellow hover.
    ''' Otherwise it uses the theme's title colours with white text.
    ''' </summary>
    Public ReadOnly Property NewsButtonBackColor As Media.SolidColorBrush
        Get
            If blnHasNews Then
                Return MyTheme.DarkYellowBrush
            Else
                Return MyTheme.Resource("ThemeTitleBackground")
            End If
        End Get
    End Property
    Public ReadOnly Property NewsButtonHoverColor As Media.SolidColorBrush
        Get
            If blnHasNews Then
                Return MyTheme.LightYellowBrush
            Else
                Return MyTheme.Resource("ThemeTitleButtonHover")
            End If
        End Get
    End Property
    Public ReadOnly Property NewsButtonForeColor As Media.SolidColorBrush
        Get
            If blnHasNews Then
                Return MyTheme.BlackBrush
            Else
                Return MyTheme.WhiteBrush
            End If
        End Get
    End Property
    ''' <summary>
    ''' Appends a state note to the window title, with disconnection taking precedence over waiting
    ''' chats. For example, a disconnected client shows the title followed by the not-connected text
    ''' in brackets even if chats are waiting. With no WhosOn object, the plain title is used.
    ''' </summary>
    Public ReadOnly Property SystemTrayToolTip As String
        Get
            Dim s As String = WindowTitle.Text
            If WhosOn IsNot Nothing Then
                If Not WhosOn.IsConnected Then
                    s &= " (" & DefaultTextStrings.NotConnected & ")"
                ElseIf WhosOn.ChattingVisitors.SomeWaiting Then
                    s &= " (" & DefaultTextStrings.ChatsWaiting & ")"
                End If
            End If
            Return s
        End Get
    End Property
    ''' <summary>
    ''' Shared by the tray icon and its Open and Log Out items. It restores the taskbar entry and
    ''' visibility before showing and focusing the window.
    ''' </summary>
    Private Sub ShowMainWindow()
        Try
            Me.ShowInTaskbar = True
            Me.Visibility = Windows.Visibility.Visible
            Me.Show()
            Me.Focus()
        Catch
            'do nothing
        End Try

    End Sub
    Private Sub SystemTray_TrayLeftMouseDown(sender As Object, e As RoutedEventArgs) Handles SystemTray.TrayLeftMouseDown
        ShowMainWindow()
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        ShowMainWindow()
    End Sub

    Private Sub mnuQuit_Click(sender As Object, e As RoutedEventArgs) Handles mnuQuit.Click
        ShutDown()
    End Sub
    Private Sub mnuLogout_Click(sender As Object, e As RoutedEventArgs) Handles mnuLogout.Click
        ShowMainWindow()
        Logout(False)
    End Sub

    ''' <summary>
    ''' Sets the message bar's text and optional button. Line breaks are flattened: carriage returns
    ''' are dropped and line feeds become spaces, so "Line one" CR LF "Line two" becomes "Line one
    ''' Line two". ButtonAction is stored for btnMessageAction_Click.
    ''' </summary>
    Private Sub ShowApplicationMessageBar(Message As String,
                                          Optional ShowButton As Boolean = False,
                                          Optional ButtonText As String = "",
                                          Optional ButtonAction As String = "")
        On Error Resume Next
        blnMessageBarButtonShow = ShowButton
        strMessageBarButtonAction = ButtonAction

        Message = Message.Replace(vbCr, "")
        Message = Message.Replace(vbLf, " ")

        MessageBarText = Message.Trim

        ' The MessageBarButtonText setter recomputes blnMessageBarButtonShow from the text length,
        ' overriding the flag assigned above. For example, ShowButton True with an empty
        ' ButtonText still hides the button.
        If ShowButton And ButtonText.Length > 0 Then
            MessageBarButtonText = ButtonText
        Else
            MessageBarButtonText = ""
        End If

    End Sub

    Public ReadOnly Property MessageBarVisibility As Windows.Visibility
        Get
            If blnMessageAvailable Then Return Windows.Visibility.Visible Else Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Visibility follows the text: any non-empty text shows the bar, and empty text hides it.
    ''' </summary>
    Public Property MessageBarText As String
        Get
            Return strMessageBarText
        End Get
        Set(value As String)
            ' Setting the same text again raises no notification, so re-showing an identical
            ' message leaves the bindings unchanged.
            If strMessageBarText = value Then Exit Property

            strMessageBarText = value
            If value.Length > 0 Then
                blnMessageAvailable = True
            Else
                blnMessageAvailable = False
            End If
            FirePropertyChanged("MessageBarText")
            FirePropertyChanged("MessageBarVisibility")
        End Set
    End Property
    Public Property MessageBarButtonText As String
        Get
            Return strMessageBarButtonText
        End Get
        Set(value As String)
            strMessageBarButtonText = value
            If value.Length > 0 Then
                blnMessageBarButtonShow = True
            Else
                blnMessageBarButtonShow = False
            End If
            FirePropertyChanged("MessageBarButtonText")
            FirePropertyChanged("MessageBarButtonVisibility")
        End Set
    End Property

    Public ReadOnly Property MessageBarButtonVisibility As Windows.Visibility
        Get
            If blnMessageBarButtonShow Then Return Windows.Visibility.Visible Else Return Windows.Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Setting the text to empty is what raises MessageBarVisibility; the flag assignment alone
    ''' would not notify the binding.
    ''' </summary>
    Private Sub btnMessageClose_Click(sender As Object, e As RoutedEventArgs) Handles btnMessageClose.Click
        blnMessageAvailable = False
        MessageBarText = ""
        strMessageBarButtonAction = ""
    End Sub

    ''' <summary>
    ''' The action is read after the bar is cleared, because clearing the text leaves
    ''' strMessageBarButtonAction intact.
    ''' </summary>
    Private Sub btnMessageAction_Click(sender As Object, e As RoutedEventArgs) Handles btnMessageAction.Click
        Try
            blnMessageAvailable = False
            MessageBarText = ""

            Select Case strMessageBarButtonAction

                Case "Update"
                    ' For Update, the bar shows an Updating notice and a 300 ms DispatcherTimer
                    ' defers InstallUpdate. This gives the dispatcher a chance to render the
                    ' notice before the update call ties up the UI thread. The new timer is
                    ' assigned to the WithEvents field, so UpdateTimer_Tick handles its ticks.
                    ShowApplicationMessageBar(TextString("txtUpdating", "Updating", "", "", "") & " " & AppTitle)
                    UpdateTimer = New DispatcherTimer
                    UpdateTimer.Interval = TimeSpan.FromMilliseconds(300)
                    UpdateTimer.Start()

                Case "Close"
                    ShutDown()

                Case "Test"
                    MsgBox("Hello")

            End Select

        Catch
            SystemError("MainWindow.btnMessageAction_Click", "")
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped first so the update runs once per click.
    ''' </summary>
    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        UpdateTimer.Stop()
        InstallUpdate()
    End Sub


    ''' <summary>
    ''' Picks the UI language and toolbar width, and for non-English languages swaps in the
    ''' localized text strings. An empty or Nothing locale is derived from the UI culture's English
    ''' name with any bracketed region removed. For example, in "German (Germany)" the "(" is at
    ''' index 7, Mid keeps the first 7 characters "German ", and Trim gives "German". Unsupported
    ''' names fall back to English.
    ''' </summary>
    Private Sub LoadStringResource(locale As String)

        Try
            Dim strLanguage As String = "en"
            If locale Is Nothing Then locale = ""

            If locale.Length = 0 Then
                Try
                    locale = Globalization.CultureInfo.CurrentUICulture.EnglishName
                    strLanguage = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
                    Dim intB As Integer = locale.IndexOf("(")
                    If intB > 0 Then locale = Mid(locale, 1, intB).Trim
                    Select Case locale
                        Case "English", "Spanish", "German", "Chinese", "French", "Italian"
                            ' no change
                        Case Else
                            locale = "English"
                            strLanguage = "en"
                    End Select
                Catch
                    locale = "English"
                    strLanguage = "en"
                End Try

                ' Only a derived locale is written to settings; an explicit argument leaves them
                ' unchanged.
                My.Settings.UILanguage = locale
                My.Settings.MyLanguage = strLanguage
            End If

            ' English keeps the currently merged text strings and a width of 80. Chinese matches
            ' no width case and keeps the previous intToolbarWidth.
            If locale = "English" Then
                intToolbarWidth = 80
            Else
                Select Case locale
                    Case "French", "Italian"
                        intToolbarWidth = 110
                    Case "German"
                        intToolbarWidth = 120
                    Case "Spanish"
                        intToolbarWidth = 100
                End Select

                Dim ResourceDictionaryTextStrings As New ResourceDictionary()
                ' The pack URI names a resource in the application assembly, for example
                ' Languages/TextStringsGerman.xaml for German.
                ResourceDictionaryTextStrings.Source = New Uri("pack://application:,,,/Languages/TextStrings" & locale & ".xaml", UriKind.Absolute)
                ' The first merged dictionary whose source ends in TextStrings.xaml is removed
                ' before the localized one is added. Errors here are swallowed by the empty Catch.
                Dim RemoveDictionary As ResourceDictionary = (From d In Application.Current.Resources.MergedDictionaries Where d.Source.OriginalString.EndsWith("TextStrings.xaml")).FirstOrDefault
                If RemoveDictionary IsNot Nothing Then Application.Current.Resources.MergedDictionaries.Remove(RemoveDictionary)
                Application.Current.Resources.MergedDictionaries.Add(ResourceDictionaryTextStrings)
            End If
        Catch

        End Try
    End Sub

End Class
