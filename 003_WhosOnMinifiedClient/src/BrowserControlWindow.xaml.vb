' Hosts a WebView2 browser in a borderless side window placed next to the application's main
' window, and reports navigation to its owner through the UrlChanging and PageError events. The
' constructor picks a starting size and position from the main window, then starts WebView2 setup
' as a task. FinishBrowserLoad runs on the UI thread once that task ends, and Navigate queues each
' page load behind the same task. The window's bounds are written to My.Settings on close, but
' only if the user has moved or resized it.
Imports System.ComponentModel
Imports System.Windows.Media.Animation
Imports Microsoft.Web.WebView2.Core

Public Class BrowserControlWindow
    Implements INotifyPropertyChanged

    'From Code
    Public ThisChattingVisitor As WhosOnClientCore.clsChattingVisitor
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event UrlChanging As EventHandler(Of String)
    Public Event PageError As EventHandler(Of String)

    Private _WindowTop As Double
    Private _WindowLeft As Double
    Private _WindowWidth As Double
    Private _WindowHeight As Double
    Private _WindowState As WindowState = WindowState.Normal
    Private _WindowMoved As Boolean
    Private _WindowLoaded As Boolean
    Dim _WebViewLoader As Task
    ''' <summary>
    ''' Exactly one of these two values is Visible. The XAML binds them through the properties
    ''' below, so either the browser or the error panel is shown, decided once when the window is
    ''' created.
    ''' </summary>
    Dim _WebViewVisibilty As Visibility = If(WebView2Missing, Visibility.Collapsed, Visibility.Visible)
    Dim _WebViewErrorVisibilty As Visibility = If(WebView2Missing, Visibility.Visible, Visibility.Collapsed)


    Public Sub SizeToFit()
        On Error Resume Next
        If _WindowHeight > SystemParameters.VirtualScreenHeight Then
            _WindowHeight = SystemParameters.VirtualScreenHeight
        End If
        ' The width is capped at the virtual screen width minus the main window's width, so both
        ' windows can fit side by side.
        If _WindowWidth > SystemParameters.VirtualScreenWidth - Application.Current.MainWindow.ActualWidth Then
            _WindowWidth = SystemParameters.VirtualScreenWidth - Application.Current.MainWindow.ActualWidth
        End If
    End Sub
    ''' <summary>
    ''' Clamps the right and bottom edges to the virtual screen first, then clamps top and left to
    ''' zero. The zero clamp wins if the window is larger than the screen. For example, Left 1500
    ''' with Width 800 on a 1920 screen becomes Left 1120. Returns True if anything moved.
    ''' </summary>
    Public Function MoveIntoView() As Boolean
        On Error Resume Next
        Dim Updated As Boolean
        If _WindowTop + _WindowHeight > SystemParameters.VirtualScreenHeight Then
            _WindowTop = SystemParameters.VirtualScreenHeight - _WindowHeight
            Updated = True
        End If
        If _WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth Then
            _WindowLeft = SystemParameters.VirtualScreenWidth - _WindowWidth
            Updated = True
        End If
        If _WindowTop < 0 Then
            _WindowTop = 0
            Updated = True
        End If
        If _WindowLeft < 0 Then
            _WindowLeft = 0
            Updated = True
        End If
        Return Updated
    End Function
    Public ReadOnly Property CurrentPage As String
        Get
            If Browser IsNot Nothing AndAlso Browser.Source IsNot Nothing Then
                Return Browser.Source.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property WebViewVisibilty As Visibility
        Get
            Return _WebViewVisibilty
        End Get
    End Property
    Public ReadOnly Property WebViewErrorVisibilty As Visibility
        Get
            Return _WebViewErrorVisibilty
        End Get
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        RestoreWindowPosition()
        If Not WebView2Missing Then
            ' WebViewLoader stays Nothing when WebView2 is missing, and Navigate relies on that to
            ' do nothing.
            _WebViewLoader = Browser.EnsureCoreWebView2Async(WebView2Environment)
            _WebViewLoader.ContinueWith(Sub()
                                            ' The continuation runs on a worker thread, so
                                            ' FinishBrowserLoad is posted back to the dispatcher
                                            ' because the WebView2 control must be used on the UI
                                            ' thread.
                                            Application.Current.Dispatcher.BeginInvoke(CType(AddressOf FinishBrowserLoad, System.Action))
                                        End Sub)
        End If
    End Sub
    Public Sub Navigate(Url As String)
        If Not _WebViewLoader Is Nothing Then
            ' Each call adds its own continuation to the setup task. A call made before setup
            ' finishes waits for it, and a call made afterwards runs at once. The URL is set
            ' through the dispatcher for the same thread reason as in the constructor.
            _WebViewLoader.ContinueWith(Sub()
                                            Application.Current.Dispatcher.BeginInvoke(Sub() Browser.Source = New Uri(Url))
                                        End Sub)
        End If
    End Sub


    Private Sub FinishBrowserLoad()
        Try
            If Browser Is Nothing Then
                SystemError("FinishBrowserLoad", "Webview browser not loaded, cannot continue. Please contact support.")
            End If
            If Browser.CoreWebView2 Is Nothing Then
                SystemError("FinishBrowserLoad", "Webview2 not loaded, cannot continue. Please contact support.")
            Else
                ' Stops pages from showing WebView2's built-in alert, confirm and prompt dialogs.
                Browser.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = False

                'add events
                AddHandler Browser.NavigationStarting, AddressOf Browser_NavigationStarting
                ' The handlers are attached only after CoreWebView2 exists, so navigation events
                ' are never handled before setup is complete.
                AddHandler Browser.NavigationCompleted, AddressOf Browser_NavigationCompleted


                'https://stackoverflow.com/questions/65159196/webview2-user-agent-control
                Browser.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.setUserAgentOverride", "{""userAgent"":""Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/49.0.2623.28 Safari/537.36 WhosOn""}")
            End If


        Catch
            SystemError("FinishBrowserLoad", "")
        End Try

    End Sub

    Public Sub Browser_NavigationCompleted(Source As Object, Args As CoreWebView2NavigationCompletedEventArgs)
        ' Owners hear nothing from a successful load. A failure raises PageError carrying the name
        ' of the WebErrorStatus value.
        If Not Args.IsSuccess Then RaiseEvent PageError(Me, Args.WebErrorStatus.ToString)
    End Sub
    Public Sub Browser_NavigationStarting(Source As Object, Args As CoreWebView2NavigationStartingEventArgs)
        ' Raised before the new page loads, with the target URI as text.
        RaiseEvent UrlChanging(Me, Args.Uri.ToString)
    End Sub

    Public Sub FirePropertyChanged(name As String)
        Try
            ' Exceptions thrown by subscribers are swallowed, so raising a change notification
            ' never fails the caller.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
    Private Sub RestoreWindowPosition()
        On Error Resume Next
        ' The 2-pixel gaps keep the window from touching the main window. For example, a 1920
        ' screen with the main window at Left 100 and Width 400 gives RightSpace 1418 and
        ' LeftSpace 98.
        Dim RightSpace As Double = SystemParameters.VirtualScreenWidth - (Application.Current.MainWindow.Left + Application.Current.MainWindow.Width + 2)
        Dim LeftSpace As Double = Application.Current.MainWindow.Left - 2
        If _WindowTop = 0 Then _WindowTop = Application.Current.MainWindow.Top
        If _WindowHeight = 0 Then _WindowHeight = Application.Current.MainWindow.Height
        If _WindowWidth = 0 Then
            ' If either side has more than 800 pixels free, the width is 800. Otherwise the width
            ' is the larger free side, with a floor of 300. In the example, the width becomes 800.
            If LeftSpace > 800 Or RightSpace > 800 Then
                _WindowWidth = 800
            Else
                If RightSpace > LeftSpace Then
                    _WindowWidth = RightSpace
                Else
                    _WindowWidth = LeftSpace
                End If
            End If
            If _WindowWidth < 300 Then
                _WindowWidth = 300
            End If
        End If
        If _WindowLeft = 0 Then
            ' The window is placed to the right of the main window when it fits. In the example,
            ' Left is 100 + 400 + 2 = 502. If the right edge would then pass the screen width, the
            ' window goes to the left of the main window instead.
            If RightSpace > _WindowWidth Then
                _WindowLeft = Application.Current.MainWindow.Left + Application.Current.MainWindow.ActualWidth + 2
                If _WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth Then
                    _WindowLeft = Application.Current.MainWindow.Left - (_WindowWidth + 2)
                End If
            Else
                _WindowLeft = Application.Current.MainWindow.Left - (_WindowWidth + 2)
            End If
        End If
        If _WindowLeft < 0 Then _WindowLeft = 0
        SizeToFit()
        MoveIntoView()
        Me.Top = _WindowTop
        Me.Left = _WindowLeft
        Me.Height = _WindowHeight
        Me.Width = _WindowWidth
        ' From this point on, size changes count as user moves.
        _WindowLoaded = True
    End Sub
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The window is hidden rather than closed, so the Closed handler does not run and no
            ' position is saved here. The popout setting and flag are cleared, and the selected
            ' chat view is refreshed.
            My.Settings.BrowserPopout = False
            Globals.FollowBrowserPopout = False
            If SelectedChatView IsNot Nothing Then
                SelectedChatView.Refresh()
            End If
            Me.Hide()
        Catch
        End Try
    End Sub
    Private Sub TtitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    Me.WindowState = WindowState.Maximized
                End If
            Else
                ' DragMove returns only when the mouse is released, so the moved flag is set after
                ' the drag has finished.
                Me.DragMove()
                _WindowMoved = True
            End If
        End If
    End Sub
    Private Sub btnWindowMaximize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If Me.WindowState = WindowState.Maximized Then
            Me.WindowState = WindowState.Normal
        Else
            Me.WindowState = WindowState.Maximized
        End If
    End Sub

    Private Sub btnWindowMinimize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Me.WindowState = WindowState.Minimized
    End Sub
    Private Sub FollowPageWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If _WindowLoaded Then _WindowMoved = True
    End Sub
    Private Sub FollowPageWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Only Normal-state bounds are stored, so maximized or minimized geometry is never saved
        ' as the window's position.
        If _WindowMoved AndAlso Me.WindowState = WindowState.Normal Then
            My.Settings.WindowFollowHeight = Me.Height
            My.Settings.WindowFollowLeft = Me.Left
            My.Settings.WindowFollowTop = Me.Top
            My.Settings.WindowFollowWidth = Me.Width
        End If
    End Sub

End Class
