Imports Microsoft.Web.WebView2.Wpf
Imports System.ComponentModel
Imports WhosOnClientCore
Imports System.Web.UI.WebControls.Expressions
Imports System.Net.Http.Headers
Imports System.Web.UI
Imports Microsoft.Web.WebView2.Core
Imports System.Threading

''' <summary>
''' Window that hosts a WebView2 browser for a chatting visitor's video session; a loading panel
''' shows until a navigation succeeds.
''' </summary>
Public Class VideoChat
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Exceptions from subscribers are swallowed so that a failing binding never reaches the
    ''' caller.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public ThisChattingVisitor As clsChattingVisitor
    Public ChatControl As ChatUserControl
    Public ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    Private blnSessionStarted As Boolean
    Private blnLoaded As Boolean
    ''' <summary>
    ''' BrowserVisibility and LoadingVisibility always take opposite states from blnLoaded; the
    ''' browser is Hidden rather than Collapsed, so it keeps its layout space while loading.
    ''' </summary>
    Public ReadOnly Property BrowserVisibility As Visibility
        Get
            If blnLoaded Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
    End Property
    Public ReadOnly Property LoadingVisibility As Visibility
        Get
            If blnLoaded = False Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns True only when the visitor's site has a non-empty session server; otherwise the
    ''' browser is pointed at about:blank, and any exception, such as a missing visitor or site,
    ''' also yields False.
    ''' </summary>
    Public Function StartSession() As Boolean
        Try
            If ThisChattingVisitor.Site.VideoChatSessionServer.Length > 0 Then
                SetUrl(ThisChattingVisitor.VideoChatURL)
                blnSessionStarted = True
                Return True
            Else
                SetUrl("about:blank")
            End If
            Return False
        Catch
            Return False
        End Try
    End Function
    Private URL As String = ""
    Private BrowserLoaded As Threading.Tasks.Task
    Public Sub New()
        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = Me

    End Sub

    Private Function SetUrl(ByVal UrL As String)
        Me.URL = UrL
        ' StartSession comes before Loaded, which starts the load too; the control waits for its window.
        If BrowserLoaded Is Nothing Then BrowserLoaded = BrowserVideo.EnsureCoreWebView2Async(WebView2Environment)
        ' The continuation runs off the UI thread, so the Source change is marshalled back through
        ' the dispatcher; Me.URL is stored first because the permission handler compares against
        ' it.
        BrowserLoaded.ContinueWith(Sub() Application.Current.Dispatcher.BeginInvoke(Sub() BrowserVideo.Source = New Uri(UrL)))
    End Function
    Public ReadOnly Property SessionActive As Boolean
        Get
            Return blnSessionStarted
        End Get
    End Property

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        Me.ChatControl.StopVideoChat()
    End Sub
    ''' <summary>
    ''' Each step is attempted even if an earlier one fails, and the result is always True; URL
    ''' keeps the last session address.
    ''' </summary>
    Public Function StopSession() As Boolean
        On Error Resume Next
        BrowserVideo.Stop()
        BrowserVideo.Source = New Uri("about:blank")
        blnSessionStarted = False
        Return True
    End Function

    ''' <summary>
    ''' Runs on the UI thread once CoreWebView2 exists, because its events cannot be subscribed
    ''' before initialization has finished.
    ''' </summary>
    Private Sub FinishBrowserLoad()
        Try
            AddHandler BrowserVideo.CoreWebView2.NavigationCompleted, AddressOf Browser_NavCompleted
            AddHandler BrowserVideo.CoreWebView2.PermissionRequested, AddressOf BrowserVideo_PermissionRequested
        Catch
            SystemError("VideoChat.FinishBrowserLoad", "")
        End Try
    End Sub

    Private Sub Browser_NavCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e.IsSuccess Then
            blnLoaded = True
        Else
            blnLoaded = False
            ' On failure the loading panel stays visible, and its text becomes the WebView2 error
            ' status name.
            lblLoading.Text = e.WebErrorStatus.ToString
        End If
        FirePropertyChanged("BrowserVisibility")
        FirePropertyChanged("LoadingVisibility")
    End Sub

    Private Sub BrowserVideo_PermissionRequested(sender As Object, e As CoreWebView2PermissionRequestedEventArgs)
        Dim requestUri As Uri = Nothing
        Dim sessionUri As Uri = Nothing
        ' A permission is granted only when the requesting page matches the session URL in scheme,
        ' host and port, compared case-insensitively; anything else, including an unparsable URI,
        ' keeps the default state.
        If Uri.TryCreate(e.Uri, UriKind.Absolute, requestUri) AndAlso
           Uri.TryCreate(Me.URL, UriKind.Absolute, sessionUri) AndAlso
           Uri.Compare(requestUri, sessionUri, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0 Then
            e.State = CoreWebView2PermissionState.Allow
        End If
    End Sub

    Private Sub VideoChat_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded starts or replaces the initialization task and chains the handler wiring onto it;
        ' a continuation that SetUrl attached earlier stays on its own task.
        BrowserLoaded = BrowserVideo.EnsureCoreWebView2Async(WebView2Environment)
        BrowserLoaded.ContinueWith(Sub() Application.Current.Dispatcher.BeginInvoke(Sub() FinishBrowserLoad()))
    End Sub
End Class
