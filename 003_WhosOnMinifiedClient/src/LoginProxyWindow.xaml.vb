' Edits the proxy settings held in My.Settings. The constructor and the Loaded handler each fill
' the type list, host, port, user name and password from the saved values. Picking a type clears
' or presets the fields. OK writes the fields back and saves them, while Cancel and the title-bar
' close button only set Cancelled. Every exit path clears IsSettingProxy before closing, and
' callers read Cancelled afterwards to tell a save from a cancel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class LoginProxyWindow
    Public Cancelled As Boolean
    Public Sub New()
        On Error Resume Next
        InitializeComponent()
        cmboProxy.Items.Clear()
        cmboProxy.Items.Add("None")
        cmboProxy.Items.Add("Tunneling")
        cmboProxy.Items.Add("SOCKS4")
        cmboProxy.Items.Add("SOCKS5")

        ' The item order (0 None, 1 Tunneling, 2 SOCKS4, 3 SOCKS5) must match the stored type
        ' number. Setting the index fires SelectionChanged, which presets the port. The saved port
        ' then replaces that preset only when it is above 0, so saved type 2 with port 0 shows
        ' 1080.
        cmboProxy.SelectedIndex = My.Settings.ProxyServerType
        txtProxyHost.Text = My.Settings.ProxyServerHost
        If My.Settings.ProxyServerPort > 0 Then txtProxyPort.Text = My.Settings.ProxyServerPort.ToString
        txtUserName.Text = My.Settings.ProxyServerUser
        txtPassword.Password = My.Settings.ProxyServerPass
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            Cancelled = True
            IsSettingProxy = False
            Close()
        Catch
        End Try
    End Sub

    Private Sub WindowTitle_MouseDown(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub LoginChangePasswordWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        On Error Resume Next
        ' Repeats the constructor's load, so the saved values win over anything SelectionChanged
        ' wrote during setup.
        cmboProxy.SelectedIndex = My.Settings.ProxyServerType
        txtProxyHost.Text = My.Settings.ProxyServerHost
        If My.Settings.ProxyServerPort > 0 Then txtProxyPort.Text = My.Settings.ProxyServerPort.ToString
        txtUserName.Text = My.Settings.ProxyServerUser
        txtPassword.Password = My.Settings.ProxyServerPass

        cmboProxy.Focus()
    End Sub

    Private Sub cmboProxy_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboProxy.SelectionChanged
        On Error Resume Next
        If cmboProxy.SelectedItem Is Nothing Then Return
        ' Matches on the item text, so the strings here must equal the ones added in the
        ' constructor. None also wipes the credentials.
        Select Case cmboProxy.SelectedItem.ToString
            Case "None"
                txtProxyHost.Text = ""
                txtProxyPort.Text = ""
                txtUserName.Text = ""
                txtPassword.Password = ""
            Case "Tunneling"
                txtProxyPort.Text = "80"
            Case "SOCKS4", "SOCKS5"
                txtProxyPort.Text = "1080"
        End Select
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        On Error Resume Next
        ' None may be saved with an empty host, but any other type with an empty host returns
        ' without saving or closing.
        If cmboProxy.SelectedIndex <> 0 Then
            If txtProxyHost.Text.Length = 0 Then Return
        End If
        My.Settings.ProxyServerType = cmboProxy.SelectedIndex
        My.Settings.ProxyServerHost = txtProxyHost.Text
        ' A blank port is stored as 0. The load code treats 0 as having no port and leaves the box
        ' empty.
        If txtProxyPort.Text.Trim.Length = 0 Then
            My.Settings.ProxyServerPort = 0
        Else
            My.Settings.ProxyServerPort = CInt(txtProxyPort.Text)
        End If
        My.Settings.ProxyServerUser = txtUserName.Text
        My.Settings.ProxyServerPass = txtPassword.Password
        Cancelled = False
        My.Settings.Save()
        IsSettingProxy = False

        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        On Error Resume Next
        Cancelled = True
        IsSettingProxy = False
        Close()
    End Sub

    Private Sub txtProxyPort_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtProxyPort.PreviewTextInput
        On Error Resume Next
        ' Blocks each keystroke whose text is not numeric, so letters never reach the port box.
        If Not IsNumeric(e.Text) Then e.Handled = True
    End Sub

End Class
