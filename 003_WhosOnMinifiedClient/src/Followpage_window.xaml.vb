Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Interaction logic for FollowPageWindow.xaml
''' </summary>
Partial Public Class FollowPageWindow
    Inherits Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The visitor this window follows. While it is Nothing, Refresh does nothing and every bound
    ''' property returns "".
    ''' </summary>
    Public ThisChattingVisitor As WhosOnClientCore.clsChattingVisitor

    ''' <summary>
    ''' Bindings reach this event because the constructor sets DataContext to the window itself.
    ''' </summary>
    Public Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The browser can only be driven once WebView2 has finished starting, so navigation is chained
    ''' onto WebViewLoader and runs on the UI thread. The property notifications below run straight
    ''' away.
    ''' </summary>
    Public Sub Refresh()
        Try
            If ThisChattingVisitor Is Nothing Then
                Exit Sub
            End If

            ' Refresh the browser too

            WebViewLoader.ContinueWith(
                Sub()
                    If ThisChattingVisitor.CurrentPageURL.Length > 0 Then
                        ' Navigation happens only when the URL differs from the one shown, so
                        ' repeated refreshes do not reload the same page. Stop cancels any load
                        ' still in progress first.
                        If BrowserFollow.CoreWebView2.Source <> ThisChattingVisitor.CurrentPageURL Then
                            BrowserFollow.CoreWebView2.Stop()
                            BrowserFollow.CoreWebView2.Navigate(ThisChattingVisitor.CurrentPageURL)
                        End If
                    Else
                        ' An empty URL clears the browser rather than leaving the previous
                        ' visitor's page on screen.
                        BrowserFollow.CoreWebView2.Navigate("about:blank")
                    End If

                End Sub, TaskScheduler.FromCurrentSynchronizationContext()
            )

            ' (Fire everything for the time being) 
            Call FirePropertyChanged("VisitorName")
            Call FirePropertyChanged("VisitorSite")
            Call FirePropertyChanged("VisitorLocation")
            Call FirePropertyChanged("CurrentPage")

        Catch ex As Exception
            ' Failures are reported with the method name instead of being thrown to the caller.
            SystemError("FollowPageWindow.Refresh", "")
        End Try
    End Sub

    ''' <summary>
    ''' Working copy of the window geometry. All the clamping is done on these fields before they
    ''' are applied to the window in one go.
    ''' </summary>
    Private _WindowTop As Double
    Private _WindowLeft As Double
    Private _WindowWidth As Double
    Private _WindowHeight As Double
    Private _WindowState As WindowState = WindowState.Normal
    ''' <summary>
    ''' Set by a title-bar drag or by a resize after loading. Closed saves the geometry only when
    ''' this is True.
    ''' </summary>
    Private _WindowMoved As Boolean
    ''' <summary>
    ''' SizeChanged only counts a resize as a user move once this is True.
    ''' </summary>
    Private _WindowLoaded As Boolean


    ''' <summary>
    ''' A saved value of 0 means "not set", and the value is then worked out from the main window.
    ''' Example: with a virtual screen 1920 wide and a main window at Left 100, Width 400,
    ''' RoomOnRight = 1920 - 502 = 1418 and RooomOnLeft = 98. The width becomes 800 and the left
    ''' edge becomes 100 + 400 + 2 = 502, which fits because 502 + 800 ≤ 1920.
    ''' </summary>
    Private Sub RestoreWindowPosition()
        ' Any failing line is skipped, and the lines after it run on whatever values are already
        ' set.
        On Error Resume Next
        ' Put onto the right, if we can, else the left.

        Dim RoomOnRight = SystemParameters.VirtualScreenWidth - (Application.Current.MainWindow.Left + Application.Current.MainWindow.Width + 2)
        Dim RooomOnLeft = Application.Current.MainWindow.Left - 2

        _WindowTop = My.Settings.WindowFollowTop
        _WindowLeft = My.Settings.WindowFollowLeft
        _WindowHeight = My.Settings.WindowFollowHeight
        _WindowWidth = My.Settings.WindowFollowWidth

        If _WindowTop = 0 Then _WindowTop = Application.Current.MainWindow.Top
        If _WindowHeight = 0 Then _WindowHeight = Application.Current.MainWindow.Height
        If _WindowWidth = 0 Then
            ' The width is 800 if either side has more than 800 free. Otherwise it takes the
            ' larger side, but never less than 300.
            If RooomOnLeft > 800 Or RoomOnRight > 800 Then
                _WindowWidth = 800
            ElseIf RoomOnRight > RooomOnLeft Then
                _WindowWidth = RoomOnRight
            Else
                _WindowWidth = RooomOnLeft
            End If
            If _WindowWidth < 300 Then _WindowWidth = 300
        End If
        If _WindowLeft = 0 Then
            ' No position yet.

            If RoomOnRight > _WindowWidth Then
                ' Not obscuring the screen, or just set it up tight on the right? Latter.

                _WindowLeft = Application.Current.MainWindow.Left + Application.Current.MainWindow.ActualWidth + 2
                ' ActualWidth may differ from Width, so the window can still overflow the right
                ' edge. If it does, it moves to the left of the main window instead.
                If _WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth Then
                    _WindowLeft = Application.Current.MainWindow.Left - (_WindowWidth + 2)
                End If
            Else
                ' Put it on the left
                _WindowLeft = Application.Current.MainWindow.Left - (_WindowWidth + 2)
            End If
        End If

        If _WindowLeft < 0 Then _WindowLeft = 0

        ' Order matters: SizeToFit shrinks the window first, so MoveIntoView clamps the final
        ' size.
        Call SizeToFit()
        Call MoveIntoView()

        Me.Top = _WindowTop
        Me.Left = _WindowLeft
        Me.Height = _WindowHeight
        Me.Width = _WindowWidth

        ' Set only after the geometry has been applied.
        _WindowLoaded = True

    End Sub

    ''' <summary>
    ''' Width is capped at the screen width minus the main window's actual width, leaving room
    ''' beside it. Example: 1920 - 400 caps the width at 1520.
    ''' </summary>
    Public Sub SizeToFit()

        On Error Resume Next

        ' The Window is too big to fit the screen.

        If _WindowHeight > SystemParameters.VirtualScreenHeight Then _WindowHeight = SystemParameters.VirtualScreenHeight
        If _WindowWidth > SystemParameters.VirtualScreenWidth - Application.Current.MainWindow.ActualWidth Then _WindowWidth = SystemParameters.VirtualScreenWidth - Application.Current.MainWindow.ActualWidth

    End Sub

    ''' <summary>
    ''' Returns True if any edge was moved. The top and left checks come last, so a window bigger
    ''' than the screen ends up pinned at 0. Example: Top 900 with Height 300 on a 1080 screen
    ''' becomes Top 780.
    ''' </summary>
    Public Function MoveIntoView() As Boolean
        On Error Resume Next

        ' Check if entirely on-screen and move if not.

        ' Do we need to even change?

        MoveIntoView = False

        If _WindowTop + _WindowHeight > SystemParameters.VirtualScreenHeight Then
            _WindowTop = SystemParameters.VirtualScreenHeight - _WindowHeight
            MoveIntoView = True
        End If

        If _WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth Then
            _WindowLeft = SystemParameters.VirtualScreenWidth - _WindowWidth
            MoveIntoView = True
        End If

        If _WindowTop < 0 Then
            _WindowTop = 0
            MoveIntoView = True
        End If
        If _WindowLeft < 0 Then
            _WindowLeft = 0
            MoveIntoView = True
        End If

    End Function

    ''' <summary>
    ''' These values only update on screen when Refresh raises PropertyChanged for them.
    ''' </summary>
    Public ReadOnly Property VisitorName As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                Return ThisChattingVisitor.Title
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property VisitorSite As String
        Get
            ' Returns "" unless both the visitor and its Site are set.
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Site IsNot Nothing Then
                Return ThisChattingVisitor.SiteName
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property VisitorLocation As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                Return ThisChattingVisitor.Location
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property CurrentPage As String
        Get
            If ThisChattingVisitor IsNot Nothing Then
                Return ThisChattingVisitor.CurrentPageURL
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The WebView2 start-up task. Refresh chains onto it so that CoreWebView2 exists before it is
    ''' used.
    ''' </summary>
    Private WebViewLoader As Task

    Public Sub New()

        InitializeComponent()

        ' Page move please.

        DataContext = Me

        RestoreWindowPosition()

        ' Browser load
        WebViewLoader = BrowserFollow.EnsureCoreWebView2Async(Globals.WebView2Environment)
        ' Runs on the UI thread's context, because WebView2 must be driven from the UI thread.
        WebViewLoader.ContinueWith(AddressOf FinishBrowserLoad, TaskScheduler.FromCurrentSynchronizationContext())

    End Sub

    ''' <summary>
    ''' Runs whether start-up succeeded or failed. If it failed, using CoreWebView2 throws and the
    ''' Catch reports it. The DevTools call that changes the user agent is not awaited.
    ''' </summary>
    Private Sub FinishBrowserLoad(LoadTask As Task)
        Try
            ' Block all Javascript dialogs.

            BrowserFollow.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = False
            BrowserFollow.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.setUserAgentOverride", "{""userAgent"":""Mozilla/5.0 (Windows NT 10.0; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/49.0.2623.28 Safari/537.36 WhosOn""}")
        Catch ex As Exception
            SystemError("FollowPageWindow.FinishBrowserLoad", "")
        End Try
    End Sub

    ''' <summary>
    ''' Any exception thrown by a handler is swallowed here, so raising the event never fails for
    ''' the caller.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
            ' Eg, if the control is re-created, the old event still exists because of a bug in C# upstream WPFToolkit. It still fires and we get an error here. 
        End Try
    End Sub

    ''' <summary>
    ''' Hides the window instead of closing it, so Closed does not run here and the geometry is not
    ''' saved. It also clears the pop-out flags and refreshes the selected chat view.
    ''' </summary>
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            My.Settings.BrowserPopout = False
            FollowBrowserPopout = False
            If SelectedChatView IsNot Nothing Then
                SelectedChatView.Refresh()
            End If
            Me.Hide()
        Catch

        End Try
    End Sub

    Private Sub TtitleBar_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        Select Case e.ChangedButton
            Case Input.MouseButton.Left
                ' A double-click toggles maximise. A single left press drags the window and marks
                ' it as moved.
                If e.ClickCount = 2 Then
                    If WindowState = WindowState.Maximized Then
                        WindowState = WindowState.Normal
                    Else
                        WindowState = WindowState.Maximized
                    End If
                Else
                    Call Me.DragMove()
                    _WindowMoved = True
                End If
        End Select
    End Sub

    Private Sub btnWindowMaximize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If WindowState = WindowState.Maximized Then
            WindowState = WindowState.Normal
        Else
            WindowState = WindowState.Maximized
        End If

    End Sub

    Private Sub btnWindowMinimize_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        WindowState = WindowState.Minimized
    End Sub

    Private Sub FollowPageWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Resizes during construction are ignored, so only later changes mark the window as moved.
        If _WindowLoaded Then
            _WindowMoved = True
        End If
    End Sub

    Private Sub FollowPageWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Saves geometry only in the Normal state, so maximised or minimised bounds are never
        ' stored. RestoreWindowPosition reads these values back next time.
        If _WindowMoved AndAlso WindowState = WindowState.Normal Then
            My.Settings.WindowFollowHeight = Me.Height
            My.Settings.WindowFollowLeft = Me.Left
            My.Settings.WindowFollowTop = Me.Top
            My.Settings.WindowFollowWidth = Me.Width
        End If
    End Sub
End Class
