' Collects a rating and feedback text along with the sender's name, company and email, then emails
' them as a plain-text report. The send button checks the three identity fields and calls
' SendFeedback, which adds the client build, connected user, server and uptime to the report. The
' result is shown in a MessageBoxWindow owned by the main window. Cancel and a successful send
' both close the panel through ApplicationMainWindow.OptionsCancelled, and the Loaded handler
' prefills name and email from the connected user.
Imports System.ComponentModel, System.Text, System.Windows
Public Class FeedbackControl : Implements INotifyPropertyChanged
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Closes the panel through the main window; a successful send makes the same call.
        ApplicationMainWindow.OptionsCancelled()
    End Sub

    Private Sub btnSend_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' One dialog with no Cancel button is reused for whichever message ends up shown.
            Dim dlg As New MessageBoxWindow
            dlg.Owner = ApplicationMainWindow
            dlg.ShowCancel = False
            dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dlg.MessageHeader = TextString("txtSendFeedback", "Send Feedback", "", "", "")

            ' Name, company and email must all be filled before SendFeedback is called.
            If txtName.Text.Length = 0 Or txtCompany.Text.Length = 0 Or txtEmail.Text.Length = 0 Then
                dlg.Message = TextString("txtFeedbackSpecify", "You must specify your name, company & email.", "", "", "")
                dlg.ShowDialog()
                Exit Sub
            End If
            ' On failure a message is shown and the text is kept with the panel left open.
            If SendFeedback() = True Then
                dlg.Message = TextString("txtFeedbackSent", "Feedback sent. Thank you for helping us to improve WhosOn!", "", "", "")
                dlg.ShowDialog()
            Else
                dlg.Message = TextString("txtFeedbackNotSent", "Feedback could not be sent. Please try again.", "", "", "")
                dlg.ShowDialog()
                Exit Sub
            End If
            ' Only the feedback text is cleared; name, company and email stay for next time.
            txtFeedback.Text = ""
            ApplicationMainWindow.OptionsCancelled()
            Exit Sub
        Catch
            Globals.SystemError("FeedbackControl.btnSend", "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns whatever SendEmail returns. Any exception is logged and gives False, which
    ''' btnSend_Click reports as not sent.
    ''' </summary>
    Private Function SendFeedback() As Boolean
        Try
            Dim c As String
            Dim sb As New StringBuilder
            Dim UpTime As TimeSpan = Now - StartupDate
            ' Whole days are folded into the hours figure. An uptime of 26 hours prints as 26 Hours.
            c = (UpTime.Days * 24 + UpTime.Hours).ToString + " Hours, " + UpTime.Minutes.ToString + " Minutes, " + UpTime.Seconds.ToString + " Seconds"
            sb.AppendLine("From: " + txtName.Text)
            sb.AppendLine("Company: " + txtCompany.Text)
            sb.AppendLine("Rating: " + Rating.Value.ToString)
            sb.AppendLine(txtFeedback.Text)
            sb.AppendLine("")
            sb.AppendLine("WhosOn WPF Client Version: " + GetBuild())
            sb.AppendLine("User:    " + vbTab + vbTab + MyConnectedUser.MyName + " Connected To Server: " + WhosOnServer)
            sb.AppendLine("Up Time: " + vbTab + c)
            ' Passes the typed email address, a fixed support address, the subject line and the
            ' assembled report.
            Return SendEmail(txtEmail.Text, "feedback@support.example", "WhosOn WPF Client Feedback Report", sb.ToString)
        Catch
            Globals.SystemError("FeedbackControl.SendFeedback", "")
            Return False
        End Try
    End Function

    Private Sub FeedbackControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        On Error Resume Next
        txtName.Focus()
        ' Only empty boxes are filled, so values the user has already typed survive a reload.
        If txtName.Text.Length = 0 Then txtName.Text = MyConnectedUser.MyName
        If txtEmail.Text.Length = 0 Then txtEmail.Text = MyConnectedUser.MyEmailAddress
        Exit Sub
    End Sub
End Class
