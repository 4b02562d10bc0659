' A WebView2 page as a control (BrowserControlWindow's content without the window): the OpenID sign-in page, and a chat's CRM and custom tabs.
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' UrlChanging reports each navigation as it starts, with its address.
''' </summary>
Public Class BrowserControl

    'From Code
    Public ThisChattingVisitor As WhosOnClientCore.clsChattingVisitor
    Public Event UrlChanging As EventHandler(Of String)

    Dim _WebViewLoader As Task
    ''' <summary>
    ''' Fixed at construction, so exactly one of the browser and the missing-runtime message is
    ''' visible.
    ''' </summary>
    Dim _WebViewVisibilty As Visibility = If(WebView2Missing, Visibility.Collapsed, Visibility.Visible)
    Dim _WebViewErrorVisibilty As Visibility = If(WebView2Missing, Visibility.Visible, Visibility.Collapsed)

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
        If Not WebView2Missing Then
            ' The load task is kept so BrowseTo can queue behind it. Its continuation runs off the UI
            ' thread whether or not the load failed, so the work goes to the dispatcher and
            ' FinishBrowserLoad checks CoreWebView2 itself.
            _WebViewLoader = Browser.EnsureCoreWebView2Async(WebView2Environment)
            _WebViewLoader.ContinueWith(Sub()
                                            Application.Current.Dispatcher.BeginInvoke(CType(AddressOf FinishBrowserLoad, System.Action))
                                        End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when WebView2 is missing. Url must be absolute; a relative one is reported and
    ''' not shown.
    ''' </summary>
    Public Sub BrowseTo(ByVal Url As String)
        If _WebViewLoader Is Nothing Then Exit Sub
        _WebViewLoader.ContinueWith(Sub()
                                        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                                       Try
                                                                                           Browser.Source = New Uri(Url)
                                                                                       Catch
                                                                                           SystemError("BrowserControl.BrowseTo", Url)
                                                                                       End Try
                                                                                   End Sub)
                                    End Sub)
    End Sub

    Private Sub FinishBrowserLoad()
        Try
            If Browser.CoreWebView2 Is Nothing Then
                SystemError("BrowserControl.FinishBrowserLoad", "Webview2 not loaded, cannot continue. Please contact support.")
            Else
                ' Page alert, confirm and prompt calls do not open default dialogs over the client.
                Browser.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = False
            End If
        Catch
            SystemError("BrowserControl.FinishBrowserLoad", "")
        End Try
    End Sub

    Private Sub Browser_NavigationStarting(Source As Object, Args As CoreWebView2NavigationStartingEventArgs) Handles Browser.NavigationStarting
        ' Fires for every navigation the page starts, not only those from BrowseTo. The WPF control
        ' raises it once its CoreWebView2 is there, so it may be handled from the start.
        RaiseEvent UrlChanging(Me, Args.Uri.ToString)
    End Sub

End Class
