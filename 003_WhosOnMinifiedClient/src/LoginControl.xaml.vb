' The first screen: it fills the login Globals and hands over to ApplicationMainWindow.LoginInfoEntered, which connects.
Imports System.ComponentModel
Imports System.Windows.Threading

''' <summary>
''' MainWindow shows this control in PanelChat (ShowLogin), disables btnLogin while it connects and
''' enables it again, with LoginMessage, when the login fails.
''' </summary>
Public Class LoginControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private strLoginMessage As String = ""
    ' Set while the boxes are filled, so filling the server box does not fill the rest from a recent
    ' server.
    Private blnFilling As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        LoadRecentServers()
        blnFilling = True
        For Each ThisServer As clsRecentServer In RecentServers
            cmboServer.Items.Add(ThisServer.Server)
        Next
        ' MainWindow.New has read these from My.Settings; the password is only kept for auto login.
        cmboServer.Text = WhosOnServer
        txtAuthString.Text = WhosOnAuthString
        txtUsername.Text = WhosOnUser
        txtPassword.Password = WhosOnPass
        txtDisplayName.Text = WhosOnName
        txtDepartment.Text = WhosOnDept
        chkAutoLogin.IsChecked = WhosOnAutoLogin
        blnFilling = False
    End Sub

    Public Property LoginMessage As String
        Get
            Return strLoginMessage
        End Get
        Set(value As String)
            ' Never Nothing: MainWindow reads its Length.
            strLoginMessage = If(value, "")
            FirePropertyChanged("LoginMessage")
            FirePropertyChanged("LoginMessageVisibility")
        End Set
    End Property
    Public ReadOnly Property LoginMessageVisibility As Visibility
        Get
            If strLoginMessage.Length > 0 Then Return Visibility.Visible Else Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Focus goes to the server box while it is empty, otherwise to the user name.
    ''' </summary>
    Public Sub SetFocus()
        If cmboServer.Text.Length = 0 Then FocusLater(cmboServer) Else FocusLater(txtUsername)
    End Sub
    ''' <summary>
    ''' Called when the user name is known and only the password is missing.
    ''' </summary>
    Public Sub StartFocus()
        FocusLater(txtPassword)
    End Sub
    Private Sub FocusLater(ByVal Target As Control)
        ' The control has only just been placed in the window; a box takes focus once it is laid
        ' out, so the call waits behind the layout. Calls run in order, so the last one wins.
        Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub() Target.Focus()))
    End Sub

    ''' <summary>
    ''' Globals.RecentServers is read from My.Settings once, one clsRecentServer.Line per server, each
    ''' ended by a line feed. MainWindow.Connected adds the server of each successful login and saves
    ''' the list.
    ''' </summary>
    Private Sub LoadRecentServers()
        If RecentServers IsNot Nothing Then Exit Sub
        RecentServers = New List(Of clsRecentServer)
        For Each Line As String In My.Settings.RecentServers.Split(CChar(vbLf))
            If Line.Length > 0 Then RecentServers.Add(New clsRecentServer With {.Line = Line})
        Next
    End Sub

    Private Sub cmboServer_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboServer.SelectionChanged
        Try
            If blnFilling Then Exit Sub
            Dim Server As String = TryCast(cmboServer.SelectedItem, String)
            Dim Recent As clsRecentServer = RecentServers.Find(Function(R) R.Server = Server)
            If Recent Is Nothing Then Exit Sub
            txtAuthString.Text = Recent.AuthenticationString
            txtUsername.Text = Recent.UserName
            txtDisplayName.Text = Recent.DisplayName
            txtDepartment.Text = Recent.Department
            ' Another server wants its own password.
            txtPassword.Password = ""
        Catch
            SystemError("LoginControl.cmboServer_SelectionChanged", "")
        End Try
    End Sub

    Private Sub btnLogin_Click(sender As Object, e As RoutedEventArgs) Handles btnLogin.Click
        Try
            ' The same three an auto login needs (MainWindow.New).
            If cmboServer.Text.Trim.Length = 0 Then
                LoginMessage = TextString("lblErrorNoServer", "No server specified")
                cmboServer.Focus()
                Exit Sub
            End If
            If txtAuthString.Text.Trim.Length = 0 Then
                LoginMessage = TextString("lblErrorNoAuthString", "No authentication string specified")
                txtAuthString.Focus()
                Exit Sub
            End If
            If txtUsername.Text.Trim.Length = 0 Then
                LoginMessage = TextString("lblErrorNoUserName", "No username specified")
                txtUsername.Focus()
                Exit Sub
            End If
            WhosOnServer = cmboServer.Text.Trim
            WhosOnAuthString = txtAuthString.Text.Trim
            WhosOnUser = txtUsername.Text.Trim
            ' An empty password is allowed: a server that signs its operators in through OpenID
            ' answers with a sign-in page, which MainWindow shows (WhosOn_OpenIdState).
            WhosOnPass = txtPassword.Password
            WhosOnName = txtDisplayName.Text.Trim
            WhosOnDept = txtDepartment.Text.Trim
            WhosOnAutoLogin = chkAutoLogin.IsChecked.Value
            LoginMessage = ""
            btnLogin.IsEnabled = False
            ApplicationMainWindow.LoginInfoEntered()
        Catch
            SystemError("LoginControl.btnLogin_Click", "")
        End Try
    End Sub

    Private Sub btnProxy_Click(sender As Object, e As RoutedEventArgs) Handles btnProxy.Click
        Try
            ' The window keeps the proxy in My.Settings, where Connect reads it.
            IsSettingProxy = True
            Dim Dlg As New LoginProxyWindow
            Dlg.Owner = Window.GetWindow(Me)
            Dlg.ShowDialog()
        Catch
            SystemError("LoginControl.btnProxy_Click", "")
        End Try
    End Sub

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub
End Class
