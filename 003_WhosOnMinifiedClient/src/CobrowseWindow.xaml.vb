' Hosts a cobrowse session with a chatting visitor in a WebView2 browser inside a custom-chrome
' WPF window. Refresh starts a BackgroundWorker whose Worker_Work calls GetURL. GetURL asks the
' Upscope REST API for the visitor's sessions by username, picks the first online one and requests
' a watch URL for it. Worker_WorkDone then hands that URL, or about:blank on error, to SetUrl,
' which waits on the BrowserLoaded task created in the Loaded handler so navigation only happens
' once the CoreWebView2 is ready. Browser_NavCompleted reveals the browser, or closes the window
' when the session ends, while errors go to a popup and a temp-folder log, and the window's bounds
' are restored from and saved to user settings.
Imports System.ComponentModel
Imports System.Deployment.Application
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading.Tasks
Imports System.Web

Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Lorlaro.WhosOn.Office365
Imports WhosOnClientCore

Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class CobrowseWindow
    Implements INotifyPropertyChanged

#Region "Events & Properties"

    'Create the delegates
    Public Delegate Sub SessionClosedDelegate(ChatUID As String)

    'Declare the fields for the delegates
    Public OnCobrowseSessionClosed As SessionClosedDelegate

    ''' <summary>
    ''' Raised only through FirePropertyChanged; the window is its own DataContext, so the XAML
    ''' bindings listen to this event.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Must be set before Refresh; its Site supplies the API settings, and its username and chat
    ''' UID drive the visitor lookup.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor
    ''' <summary>
    ''' Filled on the worker thread from ThisChattingVisitor.Site.Upscope on each load, then read by
    ''' GetURL for the endpoint and private API key.
    ''' </summary>
    Public UpscopeSettings As clsUpscopeSettings

    ''' <summary>
    ''' Appends to the log file in the user's temp folder, starting each entry on a new line; the
    ''' file is created if it doesn't exist yet.
    ''' </summary>
    Public Sub LogError(Message As String)
        My.Computer.FileSystem.WriteAllText(IO.Path.Combine(IO.Path.GetTempPath(), ErrorFile), Environment.NewLine & Message, True)
    End Sub

    ''' <summary>
    ''' Swaps the connecting popup for the error popup and hides the browser, so the message is all
    ''' that shows.
    ''' </summary>
    Public Sub ShowError(Message As String)
        BrowserFollow.Visibility = Visibility.Hidden
        lblError.Text = Message
        PopupError.IsOpen = True
        PopupConnecting.IsOpen = False
    End Sub

    ''' <summary>
    ''' For an UpscopeException the timestamped LogItem, holding request and response details, is
    ''' logged instead of the short user-facing message. This is the only place the log button is
    ''' made visible, so it appears after the first logged error.
    ''' </summary>
    Public Sub ShowError(Exception As Exception)
        If (TypeOf Exception Is UpscopeException) Then
            Me.LogError(TryCast(Exception, UpscopeException).LogItem)
        Else
            Me.LogError(Exception.Message)
        End If

        btnShowErrorLog.Visibility = Visibility.Visible

        Me.ShowError(Exception.Message)
    End Sub

    ''' <summary>
    ''' Shows the error log file in Explorer.
    ''' </summary>
    Private Sub btnShowErrorLog_Click(sender As Object, e As RoutedEventArgs) Handles btnShowErrorLog.Click
        Try
            ' Explorer's /select switch opens the folder with the file highlighted; GetTempPath
            ' ends with a separator, so plain concatenation gives the full path.
            Process.Start("explorer.exe", "/select," & IO.Path.Combine({IO.Path.GetTempPath & ErrorFile}))
        Catch
            Call SystemError("OptionsControl.btnShowErrorLog", "")
        End Try
    End Sub

    ''' <summary>
    ''' Resets the popups and title for the current visitor, then starts the worker, and
    ''' Worker_WorkDone finishes the job on the UI thread. If a load is still running,
    ''' RunWorkerAsync throws and the catch shows the reload error instead.
    ''' </summary>
    Public Sub Refresh()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub

            PopupError.IsOpen = False
            PopupConnecting.IsOpen = True
            BrowserFollow.Visibility = Visibility.Hidden
            lblConnecting.Text = "Connecting To Upscope..."
            Me.Title = $"Cobrowse Session with {ThisChattingVisitor.VisitorName}"
            WindowTitle.Text = $"Cobrowse Session with {ThisChattingVisitor.VisitorName}"

            Task.Delay(100).Wait()

            Worker.RunWorkerAsync()
        Catch
            Me.ShowError("Unable to reload upscope window")

            Call SystemError("FollowPageWindow.Refresh", "")
        End Try
    End Sub

#End Region

#Region "Constructor and Initialisation"

    ''' <summary>
    ''' Working bounds, filled by RestoreWindowPosition and adjusted by SizeToFit and MoveIntoView
    ''' before being applied to the window.
    ''' </summary>
    Private _WindowTop As Double
    Private _WindowLeft As Double
    Private _WindowWidth As Double
    Private _WindowHeight As Double
    Private _WindowState As WindowState = WindowState.Normal
    ''' <summary>
    ''' Set by a title-bar drag or a resize after loading; the bounds are saved on close only when
    ''' this is set.
    ''' </summary>
    Private _WindowMoved As Boolean
    ''' <summary>
    ''' Becomes True at the end of RestoreWindowPosition, so the size changes made while restoring
    ''' don't count as the user resizing.
    ''' </summary>
    Private _WindowLoaded As Boolean

    Private MyServer As clsServer
    Private Worker As New BackgroundWorker

    ''' <summary>
    ''' Completes when the WebView2 core is ready; SetUrl and FinishBrowserLoad are chained onto it.
    ''' </summary>
    Private BrowserLoaded As Task
    Private ErrorFile As String = "upscopeError.log"
    ''' <summary>
    ''' Sent to the service as on_end_url; when the browser lands on it, Browser_NavCompleted closes
    ''' the window.
    ''' </summary>
    Private Const _UpscopeEndPage = "about:blank#upscope-close"

    ''' <summary>
    ''' Popups don't follow their window when it moves, so they are re-placed each time it does.
    ''' </summary>
    Private Sub Window_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        Call ResetPopups()
    End Sub

    ''' <summary>
    ''' Changing VerticalOffset and setting it back makes each centred popup recompute its position
    ''' without shifting it.
    ''' </summary>
    Private Sub ResetPopups()
        PopupConnecting.Placement = PlacementMode.Center
        PopupConnecting.VerticalOffset += 1
        PopupConnecting.VerticalOffset -= 1

        PopupError.Placement = PlacementMode.Center
        PopupError.VerticalOffset += 1
        PopupError.VerticalOffset -= 1
    End Sub

    ''' <summary>
    ''' Loads the saved bounds, or on first use places the window beside the main window, then
    ''' clamps and applies them. On Error Resume Next skips any failing step and keeps the earlier
    ''' values.
    ''' </summary>
    Private Sub RestoreWindowPosition()
        On Error Resume Next

        _WindowTop = My.Settings.WindowFollowTop
        _WindowLeft = My.Settings.WindowFollowLeft
        _WindowHeight = My.Settings.WindowFollowHeight
        _WindowWidth = My.Settings.WindowFollowWidth

        ' Comparing a Double to Nothing tests for 0, so a saved top of 0 is handled as if no
        ' position had been saved.
        If _WindowTop = Nothing Then

            'We've not opened before.
            Dim RightGap As Double = SystemParameters.VirtualScreenWidth - (Application.Current.MainWindow.Left + Application.Current.MainWindow.Width + 2)
            Dim LeftGap As Double = Application.Current.MainWindow.Left - 2

            _WindowTop = Application.Current.MainWindow.Top
            _WindowHeight = Application.Current.MainWindow.Height

            If _WindowWidth = Nothing Then
                ' Example: on a 1920 px wide screen with the main window at Left 100 and Width
                ' 400, RightGap is 1920 - 502 = 1418 and LeftGap is 98, so the width becomes 800.
                ' When neither gap exceeds 800 the larger gap is used, and the width never falls
                ' below 300.
                If (LeftGap > 800 Or RightGap > 800) Then
                    _WindowWidth = 800
                Else
                    If (RightGap > LeftGap) Then
                        _WindowWidth = RightGap
                    Else
                        _WindowWidth = LeftGap
                    End If
                End If

                If (_WindowWidth < 300) Then _WindowWidth = 300
            End If

            If _WindowLeft = Nothing Then
                ' Continuing the example, 1418 > 800 puts the window at 100 + 400 + 2 = 502, and
                ' 502 + 800 fits within 1920, so it stays there. Otherwise it goes left of the
                ' main window, and a negative left is then raised to 0.
                If (RightGap > _WindowWidth) Then
                    _WindowLeft = Application.Current.MainWindow.Left + Application.Current.MainWindow.ActualWidth + 2

                    If (_WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth) Then
                        _WindowLeft = Application.Current.MainWindow.Left - (_WindowWidth + 2)
                    End If
                Else
                    _WindowLeft = Application.Current.MainWindow.Left - (_WindowWidth + 2)
                End If
            End If

            If (_WindowLeft < 0) Then _WindowLeft = 0
        End If

        ' Both helpers work on the fields, so the window itself is sized and moved only once,
        ' below.
        Call Me.SizeToFit()

        Call Me.MoveIntoView()

        Me.Top = _WindowTop
        Me.Left = _WindowLeft
        Me.Height = _WindowHeight
        Me.Width = _WindowWidth

        _WindowLoaded = True
    End Sub

    ''' <summary>
    ''' Caps the height at the virtual screen height and the width at the screen width left beside
    ''' the main window, e.g. 1920 - 400 = 1520.
    ''' </summary>
    Public Sub SizeToFit()
        On Error Resume Next

        If (_WindowHeight > SystemParameters.VirtualScreenHeight) Then _WindowHeight = SystemParameters.VirtualScreenHeight
        If (_WindowWidth > SystemParameters.VirtualScreenWidth - Application.Current.MainWindow.ActualWidth) Then
            _WindowWidth = SystemParameters.VirtualScreenWidth - Application.Current.MainWindow.ActualWidth
        End If
    End Sub

    ''' <summary>
    ''' Fixes at most one edge per call, checking bottom, right, top and then left, and returns True
    ''' if it changed something. Example: with top 300 and height 900 on a 1080 px screen, top
    ''' becomes 180 and the left edge isn't checked.
    ''' </summary>
    Public Function MoveIntoView() As Boolean
        On Error Resume Next

        If (_WindowTop + _WindowHeight > SystemParameters.VirtualScreenHeight) Then
            _WindowTop = SystemParameters.VirtualScreenHeight - _WindowHeight
            Return True
        End If

        If (_WindowLeft + _WindowWidth > SystemParameters.VirtualScreenWidth) Then
            _WindowLeft = SystemParameters.VirtualScreenWidth - _WindowWidth
            Return True
        End If

        If _WindowTop < 0 Then
            _WindowTop = 0
            Return True
        End If

        If _WindowLeft < 0 Then
            _WindowLeft = 0
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs on a worker thread. Reading Result blocks until GetURL finishes, and any exception
    ''' arrives wrapped in an AggregateException, which Worker_WorkDone unwraps.
    ''' </summary>
    Private Sub Worker_Work(Sender As Object, e As DoWorkEventArgs)
        UpscopeSettings = ThisChattingVisitor.Site.Upscope
        e.Result = Me.GetURL(ThisChattingVisitor.VisitorUsername, ThisChattingVisitor.ChatUID).Result
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the worker ends. Errors from GetURL arrive as the InnerException
    ''' of the wrapper, so both levels are checked for an UpscopeException before falling back to a
    ''' generic message.
    ''' </summary>
    Private Sub Worker_WorkDone(Sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then
                If (TypeOf e.Error Is UpscopeException) Then
                    ShowError(e.Error)
                ElseIf (TypeOf e.Error.InnerException Is UpscopeException) Then
                    ShowError(e.Error.InnerException)
                Else
                    ShowError($"Unexpected error whilst connecting to Upscope. Error was {e.Error.Message}")
                End If

                ' Navigates away from any earlier session still shown.
                Me.SetUrl("about:blank")

            Else
                Me.SetUrl(CStr(e.Result))
                ' The connecting popup stays open with this text until Browser_NavCompleted hides
                ' it.
                lblConnecting.Text = "Loading Upscope..."
            End If
        Catch ex As Exception
            ShowError($"Unexpected error whilst connecting to Upscope. Error was {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Carries a short message for the user and a longer LogItem with request and response details
    ''' for the log file.
    ''' </summary>
    Protected Class UpscopeException
        Inherits Exception

        Protected _logItem As String
        Property LogItem As String
            Set(value As String)
                ' Each entry is stamped with the local time in year/month/day hour:minute:second
                ' form.
                Me._logItem = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & Environment.NewLine & value
            End Set
            Get
                Return Me._logItem
            End Get
        End Property

        Public Sub New(ByVal message As String, ByVal errorMsg As String)
            MyBase.New(message)

            Me.LogItem = errorMsg
        End Sub
    End Class

    ''' <summary>
    ''' Makes two calls: a search of the visitor list by username, then a POST asking for a watch
    ''' URL for the first online visitor found. Each failure becomes an UpscopeException with a
    ''' message for the user and the raw request and response for the log.
    ''' </summary>
    Private Async Function GetURL(Username As String, ChatUID As String) As Task(Of String)
        Dim Result As HttpResponseMessage

        Dim Client As HttpClient = New HttpClient
        Dim WebClient As WebClient = New WebClient

        ' The private key authenticates both requests sent through this client.
        Client.DefaultRequestHeaders.Add("X-API-KEY", Me.UpscopeSettings.PrivateApiKey)

        Dim ListURL As HttpResponseMessage = Await Client.GetAsync($"https://{UpscopeSettings.Endpoint}/v1.1/list.json?search={Username}")
        Dim ListResponse As String
        Dim ListJSON As Linq.JObject

        Result = ListURL
        ListResponse = Await ListURL.Content.ReadAsStringAsync
        ListJSON = Linq.JObject.Parse(ListResponse)

        ' A response with an error field is reported with the service's code; an empty visitors
        ' array means the search matched no session.
        If (ListJSON("error") Is Nothing = False) Then
            Throw New UpscopeException($"Upscope provided an error code: {ListJSON("error")} please contact Technical Support.", ListURL.RequestMessage.ToString & Environment.NewLine & ListURL.ToString & Environment.NewLine & Await ListURL.Content.ReadAsStringAsync)

        ElseIf (ListJSON("visitors").Any = False) Then
            Throw New UpscopeException("Unable to find visitor session. This usually means there is a problem with the tracking code. Please contact Technical Support.", ListURL.RequestMessage.ToString & Environment.NewLine & ListURL.ToString & Environment.NewLine & Await ListURL.Content.ReadAsStringAsync)

        End If

        'Get a list of our visitors
        Dim Visitor As Linq.JToken = ListJSON("visitors").Where(Function(J As Linq.JToken)
                                                                    Return J("is_online").ToObject(Of Boolean)
                                                                End Function).FirstOrDefault

        'The first active visitor will do.
        If (Visitor Is Nothing) Then Throw New UpscopeException("Unable to find active visitor session. This usually means they left the website.", ListURL.ToString)
        Dim VisitorID As Linq.JToken = Visitor("short_id")

        ' branding sets the end page the window watches for, agent names the signed-in user from
        ' MyServer, and metadata ties the session to this chat and client build.
        Dim CobrowseData As String = $"{{
                    ""branding"": {{
                    ""naked"": true,
                    ""retry_url"": null,
                    ""no_bottom_bar"": false,
                    ""on_end_url"": ""{_UpscopeEndPage}""
                    }},
                    ""agent"": {{
                    ""id"": ""{MyServer.MyConnectedUser.UserName}"",
                    ""name"": ""{MyServer.MyConnectedUser.MyName}""
                    }},
                    ""metadata"": {{
                    ""chatuid"": ""{ChatUID}"",
                    ""platform"": ""modern"",
                    ""version"": ""{GetBuild()}""
                    }}
                }}"
        Dim Response As HttpResponseMessage = Await Client.PostAsync($"https://{UpscopeSettings.Endpoint}/v1.1/visitors/{VisitorID}/watch_url.json", New StringContent(CobrowseData, Encoding.UTF8, "application/json"))

        ' 404 means the session is gone and 402 a plan limit. Any other non-200 status gets a
        ' generic message, with the URL, request body and response text logged.
        If (Response.StatusCode = HttpStatusCode.NotFound) Then
            Throw New UpscopeException("Unable to find active visitor session. This usually means they left the website.", Response.RequestMessage.ToString & Environment.NewLine & Response.ToString & Environment.NewLine & Await Response.Content.ReadAsStringAsync)

        ElseIf (Response.StatusCode = HttpStatusCode.PaymentRequired) Then
            Throw New UpscopeException("Unable to start screen share due to subscription limitations. Please contact your account manager.", Response.RequestMessage.ToString & Environment.NewLine & Response.ToString & Environment.NewLine & Await Response.Content.ReadAsStringAsync)

        ElseIf (Response.StatusCode <> HttpStatusCode.OK) Then
            Dim ExceptionMessage As String = $"An unknown Upscope error occurred. The HTTP response code was {Response.StatusCode}. Additional logging information saved to {ErrorFile}"
            Dim ExceptionLog As String = $"Error occurred on https://{UpscopeSettings.Endpoint}/v1.1/visitors/{VisitorID}/watch_url.json" & vbCrLf & CobrowseData & vbCrLf & vbCrLf

            If (Not (Response.Content Is Nothing)) Then
                ExceptionLog &= Await Response.Content.ReadAsStringAsync

            End If

            Throw New UpscopeException(ExceptionMessage, ExceptionLog)
        End If

        ' The 200 response body is parsed and its watch_url field is returned as the page to load.
        Dim WatchResponse As String = Await Response.Content.ReadAsStringAsync
        Dim WatchJSON As Linq.JObject = Linq.JObject.Parse(WatchResponse)
        Return WatchJSON("watch_url").ToString
    End Function

#End Region

    ''' <summary>
    ''' The worker handlers are attached before anything can start the worker. The window is
    ''' positioned before it shows, and the browser stays hidden until a navigation completes.
    ''' </summary>
    Public Sub New(ForServer As clsServer)

        Call Me.InitializeComponent()

        AddHandler Me.Worker.DoWork, AddressOf Me.Worker_Work
        AddHandler Me.Worker.RunWorkerCompleted, AddressOf Me.Worker_WorkDone

        Me.DataContext = Me

        Call RestoreWindowPosition()

        MyServer = ForServer
        PopupConnecting.IsOpen = True
        PopupError.IsOpen = False

        'https://github.com/dotnet/wpf/issues/434
        Me.PopupConnecting.Placement = PlacementMode.Center
        ' The same offset nudge as ResetPopups, so the centred popups are placed against the
        ' restored window position.
        Me.PopupConnecting.VerticalOffset += 1
        Me.PopupConnecting.VerticalOffset -= 1

        Me.PopupError.Placement = PlacementMode.Center
        Me.PopupError.VerticalOffset += 1
        Me.PopupError.VerticalOffset -= 1

        Me.BrowserFollow.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once the core is ready; CoreWebView2 can't be used before that, so the
    ''' handler isn't attached in the constructor.
    ''' </summary>
    Private Sub FinishBrowserLoad()
        Try
            AddHandler Me.BrowserFollow.CoreWebView2.NavigationCompleted, AddressOf Me.Browser_NavCompleted
        Catch
            Call SystemError("CobrowseWindow.FinishBrowserLoad", "")
        End Try

    End Sub

    Private Sub SetUrl(Url As String)
        ' ContinueWith runs on a thread-pool thread, so the Source change is marshalled back
        ' through the Dispatcher; if the core is already ready, it runs straight away.
        BrowserLoaded.ContinueWith(Sub() Application.Current.Dispatcher.BeginInvoke(Sub() Me.BrowserFollow.Source = New Uri(Url)))
    End Sub

    ''' <summary>
    ''' Exceptions from handlers are swallowed so a failing binding can't break the caller.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Turns off the popout setting and flag and refreshes the selected chat view before closing;
    ''' any failure is ignored.
    ''' </summary>
    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            My.Settings.BrowserPopout = False
            FollowBrowserPopout = False
            If SelectedChatView IsNot Nothing Then SelectedChatView.Refresh()

            Me.Close()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Stands in for the system title bar: a double-click toggles maximised, and a left drag moves
    ''' the window and marks it as moved so its position is saved.
    ''' </summary>
    Private Sub TtitleBar_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles TitleBar.MouseDown

        On Error Resume Next

        If e.ChangedButton = Input.MouseButton.Left Then

            If e.ClickCount = 2 Then

                If Me.WindowState = WindowState.Maximized Then
                    Me.WindowState = WindowState.Normal
                Else
                    Me.WindowState = WindowState.Maximized
                End If
            Else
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

    ''' <summary>
    ''' Any resize after loading counts as a user change.
    ''' </summary>
    Private Sub FollowPageWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        If _WindowLoaded = True Then
            _WindowMoved = True
        End If

    End Sub

    ''' <summary>
    ''' Saves the bounds only after a move or resize, and only in the Normal state, so a maximised
    ''' or minimised size is never stored.
    ''' </summary>
    Private Sub FollowPageWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If _WindowMoved = True AndAlso Me.WindowState = WindowState.Normal Then
            My.Settings.WindowFollowHeight = Me.Height
            My.Settings.WindowFollowLeft = Me.Left
            My.Settings.WindowFollowTop = Me.Top
            My.Settings.WindowFollowWidth = Me.Width
        End If
    End Sub

    ''' <summary>
    ''' The service sends the browser to the end page when the session finishes, which closes the
    ''' window. Any other completed navigation hides the connecting popup and reveals the browser.
    ''' </summary>
    Private Sub Browser_NavCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)

        If (_UpscopeEndPage.Equals(BrowserFollow.Source.ToString())) Then
            Close()
        End If

        PopupConnecting.IsOpen = False
        BrowserFollow.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Creates the WebView2 core from the shared environment in Globals, and SetUrl and
    ''' FinishBrowserLoad both wait on this task.
    ''' </summary>
    Private Sub CobrowseWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        BrowserLoaded = BrowserFollow.EnsureCoreWebView2Async(Globals.WebView2Environment)
        BrowserLoaded.ContinueWith(Sub() Application.Current.Dispatcher.BeginInvoke(Sub() FinishBrowserLoad()))
    End Sub

End Class
