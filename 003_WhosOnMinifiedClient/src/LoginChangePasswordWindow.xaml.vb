' The password change the server asks for after login (MainWindow.ShowPasswordChangeWindow); cancelling it ends the program.
Imports WhosOnClientCore

''' <summary>
''' The checks are those of the options' password change (OptionsControl.PasswordChangeProblem).
''' </summary>
Public Class LoginChangePasswordWindow
    Public WhosOn As clsServer

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Cancelled unless the change goes through; MainWindow shuts down on a cancelled change.
        IsChangingPasswordCancelled = True
    End Sub

    Private Sub LoginChangePasswordWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtCurrentPassword.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Dim Problem As String = OptionsControl.PasswordChangeProblem(txtCurrentPassword.Password, txtNewPassword.Password, txtNewPassword2.Password, WhosOn.WhosOnServerPassword)
            If Problem.Length > 0 Then
                lblMessage.Text = Problem
                Exit Sub
            End If
            WhosOn.OperatorChangePassword(txtCurrentPassword.Password, txtNewPassword.Password)
            ' The server's refusal reaches the message bar; the window stays open for another try.
            If WhosOn.WhosOnServerPassword <> txtNewPassword.Password Then
                lblMessage.Text = TextString("txtPasswordNotChanged", "The password could not be changed.")
                Exit Sub
            End If
            ' The next login, and an auto login, use the new password; stored as MainWindow.Connected
            ' stores it.
            WhosOnPass = txtNewPassword.Password
            My.Settings.LastPasswordEncrypted = WhosOnClientCore.Globals.StringEncryptor.EncryptString(WhosOnPass)
            IsChangingPasswordCancelled = False
            Close()
        Catch
            SystemError("LoginChangePasswordWindow.btnOK_Click", "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs) Handles btnWindowClose.Click
        Close()
    End Sub

    Private Sub LoginChangePasswordWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' MainWindow sets this before it opens the window, so that it opens only once.
        IsChangingPassword = False
    End Sub

    ''' <summary>
    ''' DragMove throws unless the left button is down. It is needed because the window has no
    ''' system title bar.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles TitleBar.MouseDown
        On Error Resume Next
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub
End Class
