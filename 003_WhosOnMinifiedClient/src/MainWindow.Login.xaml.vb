Imports System.Timers
Imports WhosOnClientCore
Imports WhosOnMinifiedClient.clsMisc
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Threading
Imports TelephonyProxy
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Newtonsoft.Json.Linq
Imports System.Runtime.ExceptionServices
Imports Lorlaro.WhosOn.Office365
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Windows.Controls.Primitives
Imports Hardcodet.Wpf.TaskbarNotification
Imports WhosOnClientCore.clsServer
Imports System.Deployment.Application
Imports System.Timers.Timer
Imports System.Net.Http


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' Our primary WhosOn Server that will operate this whole program

    ' WebView2

#Region "Main Constructor and Window Events"

    ''' <summary>
    ''' Logs into the server using the details provided by the User in LoginControl
    ''' </summary>
    Public Async Sub LoginInfoEntered()
        Try
            ' Attempt to login
            If Await Connect() = False Then
                ' Failed Login - Display Login  and cleanup
                If Me.WindowState <> WindowState.Minimized Then PopupConnecting.IsOpen = False

                ' Initialize if needed
                If LoginView Is Nothing Then LoginView = New LoginControl()

                ' Make sure controls are active (Could have been earlier clicked that has disabled them)
                LoginView.btnLogin.IsEnabled = True

                ' Display
                LoginView.Visibility = Visibility.Visible

                ' Set Error Message
                If LoginView.LoginMessage.Length = 0 Or (WhosOn.LastErrorText.Length > 0) Then
                    ' The localized text always comes first, then a space, then the server's
                    ' LastErrorText, which may be empty. A message set earlier is kept only when
                    ' it is non-empty and the server gives no error text.
                    LoginView.LoginMessage = TextString("txtCouldNotLogin", "Could Not login. Please check your login details.", "", "", "") + " " + Me.WhosOn.LastErrorText
                End If

                ' Display
                PanelChat.Content = LoginView
            Else
                ' Successful Login

                '   Hide the Error Message Bar (if it was showing)
                MessageBarText = ""

            End If

        Catch ex As Exception
            ' An exception here is only reported. The connecting popup and the login panel are
            ' left as they were.
            SystemError("MainWindow.LoginInfoEntered")
        End Try


    End Sub

    'Boolean Function Connect - Connects to the server, sets everything up and then runs Whoson.Connect
    Public Async Function Connect() As Task(Of Boolean)
        Try
            ' Display the connecting message on the screen if we are visible and maximised
            If Me.IsVisible And Me.WindowState <> WindowState.Minimized And Me.IsActive Then PopupConnecting.IsOpen = True

            ' Hide login window if open
            If LoginView IsNot Nothing Then LoginView.Visibility = Visibility.Hidden

            ' Update the UI
            DoEvents()

            ' initialise these properties - important when we are going to and from offline
            SelectedSite = Nothing
            ' Selections are cleared before the views are rebuilt below, so nothing keeps pointing
            ' at items from an earlier session.
            SelectedChat = Nothing
            SelectedMissedChat = Nothing
            SelectedOperator = Nothing

            ' Initialize Lists
            ChattingVisitorsListView = New ChattingVisitorsControl
            ' Every connect attempt, including a retry after a failed login, discards the previous
            ' list views and creates new ones.
            MissedChatsListView = New MissedChatsControl
            ClosedChatsListView = New ChattingVisitorsControl
            OperatorsListView = New OperatorsControl(WhosOn)
            SitesListView = New SitesControl
            SiteView = New SiteControl
            SettingsMenu = New SettingsMenuControl
            SupervisorView = New ChatSupervisorViewControl
            NewsView = New NewsControl

            ' The closed-chats list reuses the chatting visitors control, and this flag is all
            ' that tells the two apart.
            ClosedChatsListView.ClosedChatsOnly = True

            ' This runs only after OperatorsListView has been replaced above, so operators load
            ' into the new list.
            If ShowOperatorsWhenOffline Then LoadOperators()

            '  ************* SET UP WHOSON SERVER PROPERTIES *************

            ' Set up firewall information. We are setting the properties instead of the global variables this way so server event handlers will triger for firewall errors. 
            ' It's better to deal with the issue in MainWindow than deal with it in the WhosOn Client. 
            If My.Settings.ProxyServerType <> clsServer.ProxyType.ProxyNone Then
                Me.WhosOn.FirewallType = My.Settings.ProxyServerType
                Me.WhosOn.FirewallHost = My.Settings.ProxyServerHost
                Me.WhosOn.FirewallPort = My.Settings.ProxyServerPort
                Me.WhosOn.FirewallUser = My.Settings.ProxyServerUser
                Me.WhosOn.FirewallPass = My.Settings.ProxyServerPass
            Else
                ' With no proxy only the type is reset. Host, port, user and password keep
                ' whatever values they held before.
                Me.WhosOn.FirewallType = clsServer.ProxyType.ProxyNone
            End If

            'Server we are going to be connectin to
            Me.WhosOn.WhosOnServer = WhosOnServer
            Me.WhosOn.WhosOnServerAuthString = WhosOnAuthString

            ' Check for the hosted server
            If WhosOnServer = "chat.whoson.com" Or WhosOnServer = "localhost" Then
                If WhosOnAuthString = "PSLHOSTED" Then
                End If
            End If

            ' Set Auto Away On Start
            If My.Settings.AutoAwayOnStart Then WhosOn.OperatorStatusOnLogin = clsServer.opStatus.Away

            ' Language setting
            If My.Settings.MyLanguage.Length > 0 Then
                ' An empty language setting leaves OperatorLanguage unchanged rather than clearing
                ' it.
                WhosOn.OperatorLanguage = My.Settings.MyLanguage
            End If

            ' This is reset to False on every connect attempt, so a value from an earlier session
            ' does not carry into this one.
            blnGracefullClose = False

            ' Connecting Operator to WhosOn Server
            Return Await Task.Run(Function()
                                      ' The blocking connect runs on a worker thread so the window
                                      ' stays responsive. When OpenIdStatus is
                                      ' SelfHostedAuthorized it finishes the login with
                                      ' ConnectCompleteLogin; otherwise it runs a full Connect
                                      ' with the same details.
                                      If WhosOn.OpenIdStatus = WhosOnClientCore.Globals.OpenIdState.SelfHostedAuthorized Then
                                          Return WhosOn.ConnectCompleteLogin(WhosOnServer, WhosOnAuthString, WhosOnUser, WhosOnPass, WhosOnName, WhosOnDept)

                                      Else
                                          Return WhosOn.Connect(WhosOnServer, WhosOnAuthString, WhosOnUser, WhosOnPass, WhosOnName, WhosOnDept)

                                      End If
                                  End Function)

        Catch ex As Exception
            ' Any exception while setting up is reported and turned into False, so
            ' LoginInfoEntered shows the login panel instead of the error escaping.
            SystemError("MainWindow.Connect")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Connects the OAuth providers with AuthentiCate or provides an AuthentiCate login prompt
    ''' </summary>
    Public Async Function ConnectAfterOpenId(Url As String) As Task(Of Boolean)
        ' This runs on a worker thread with no Try, so any exception from ConnectCompleteOpenId
        ' reaches the awaiting caller.
        Return Await Task.Run(Function() WhosOn.ConnectCompleteOpenId(Url))

    End Function

#End Region

End Class
