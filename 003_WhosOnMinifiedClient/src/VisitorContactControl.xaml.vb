' Shows and edits the contact details of one chatting visitor, and writes them back to the visitor
' and its chat record. Update fills the text boxes, first topping up empty fields of the chat's
' visit detail from the visitor object. SaveToWhosOn copies the boxes back into both objects and
' notifies the main window. The Office 365 button saves first, then logs in and sends a
' tab-separated field list built from the freshly saved visitor. Every method reads the public
' ThisChattingVisitor field, so callers set it before calling Update.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports WhosOnClientCore
Imports WhosOnOffice365

Public Class VisitorContactControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The visitor being shown. Update blanks the form and stops when it is Nothing, while both
    ''' save paths expect it to be set.
    ''' </summary>
    Public ThisChattingVisitor As clsChattingVisitor

    Public Sub New()
        InitializeComponent()
        ' Binding the control to itself lets the XAML read properties such as Office365Visibility
        ' directly.
        Me.DataContext = Me
    End Sub

    Public ReadOnly Property Office365Visibility As Visibility
        Get
            ' Collapsed rather than Hidden means anything bound to this takes no layout space when
            ' the flag is off.
            If Office365Enabled Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Sub Update()
        Try
            ' Every box, including the save status, is cleared first, so a Nothing visitor or a
            ' failure part-way leaves no details from a previous visitor on screen.
            txtName.Text = ""
            txtCompany.Text = ""
            txtCountry.Text = ""
            txtCity.Text = ""
            txtEmail.Text = ""
            txtPostCode.Text = ""
            txtTelephone.Text = ""
            txtWeb.Text = ""
            txtAddress1.Text = ""
            txtNotes.Text = ""
            txtSaveResult.Text = ""

            If ThisChattingVisitor Is Nothing Then Exit Sub

            If ThisChattingVisitor.Chat.ChatVisitDetail IsNot Nothing Then
                With ThisChattingVisitor.Chat.ChatVisitDetail
                    ' Only empty fields of the visit detail are filled, so values already saved
                    ' there win over the visitor's. The detail object itself is changed, not just
                    ' the display.
                    If .SiteKey.Length = 0 AndAlso ThisChattingVisitor.Site IsNot Nothing Then .SiteKey = ThisChattingVisitor.Site.SiteKey
                    If .IP.Length = 0 Then .IP = ThisChattingVisitor.IPAddress
                    If .UserName.Length = 0 Then .UserName = ThisChattingVisitor.VisitorUsername
                    If .ContactName.Length = 0 Then .ContactName = ThisChattingVisitor.VisitorName
                    If .ContactEmail.Length = 0 Then .ContactEmail = ThisChattingVisitor.ContactEmail
                    ' City and country fall back twice, to the saved contact value first and then
                    ' the location value. For example, an empty ContactCity with a LocationCity of
                    ' Leeds leaves the detail's city as Leeds.
                    If .ContactCity.Length = 0 Then .ContactCity = ThisChattingVisitor.ContactCity
                    If .ContactCity.Length = 0 Then .ContactCity = ThisChattingVisitor.LocationCity
                    If .ContactCountry.Length = 0 Then .ContactCountry = ThisChattingVisitor.ContactCountry
                    If .ContactCountry.Length = 0 Then .ContactCountry = ThisChattingVisitor.LocationCountry
                    If .ContactCompany.Length = 0 Then .ContactCompany = ThisChattingVisitor.ContactCompany
                    If .ContactStreet.Length = 0 Then .ContactStreet = ThisChattingVisitor.ContactStreet
                    If .ContactZip.Length = 0 Then .ContactZip = ThisChattingVisitor.ContactPostCode
                    If .ContactTelephone.Length = 0 Then .ContactTelephone = ThisChattingVisitor.ContactTelephone
                    If .ContactWebSite.Length = 0 Then .ContactWebSite = ThisChattingVisitor.ContactWeb

                    txtName.Text = .ContactName
                    txtCompany.Text = .ContactCompany
                    txtEmail.Text = .ContactEmail
                    txtWeb.Text = .ContactWebSite
                    txtAddress1.Text = .ContactStreet
                    txtCity.Text = .ContactCity
                    txtPostCode.Text = .ContactZip
                    txtCountry.Text = .ContactCountry
                    txtTelephone.Text = .ContactTelephone
                    ' Notes exist only on the visit detail, so the other branch leaves this box
                    ' empty.
                    txtNotes.Text = .ContactNotes
                End With
            Else
                ' Without a visit detail, the boxes are shown straight from the visitor, using
                ' location for country and city and writing nothing back.
                With ThisChattingVisitor
                    txtName.Text = .VisitorName
                    txtEmail.Text = .ContactEmail
                    txtCompany.Text = .ContactCompany
                    txtCountry.Text = ThisChattingVisitor.LocationCountry
                    txtCity.Text = ThisChattingVisitor.LocationCity
                    txtAddress1.Text = .ContactStreet
                    txtTelephone.Text = .ContactTelephone
                    txtPostCode.Text = .ContactPostCode
                    txtWeb.Text = .ContactWeb
                End With
            End If


        Catch ex As Exception
            SystemError("VisitorContactControl.Update", "")
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        SaveToWhosOn()
    End Sub


    ''' <summary>
    ''' Any exception thrown by a listener is swallowed, so a failing handler cannot break the
    ''' caller.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub btnOffice365Contact_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The address is checked in the text box rather than on the visitor, because the save
            ' below copies it from there.
            If txtEmail.Text.Length = 0 Then
                AskForConfirmation("Office 365", "Email address cannot be blank.", False)
                Exit Sub
            End If

            ' Saving first pushes the boxes into ThisChattingVisitor, which the payload below is
            ' built from. Without this step the contact would carry the values from before the
            ' edits.
            SaveToWhosOn()

            Dim oHandler = New clsWhosOnOffice365
            Dim sResult As String

            sResult = oHandler.Login(Globals.Office365URL, Globals.Office365Username, Globals.Office365Password)
            If sResult = "OK" Then
                ' Each line is a field name, a tab and the value. First name and surname are not
                ' set by the save, so they carry whatever the visitor already held.
                Dim strData As New StringBuilder
                strData.Append("Email1Address" & vbTab & ThisChattingVisitor.ContactEmail & vbNewLine)
                strData.Append("BusinessPhone" & vbTab & ThisChattingVisitor.ContactTelephone & vbNewLine)
                strData.Append("BusinessAddress" & vbTab & ThisChattingVisitor.ContactStreet & vbNewLine)
                strData.Append("BusinessAddressCity" & vbTab & ThisChattingVisitor.ContactCity & vbNewLine)
                strData.Append("BusinessAddressCountry" & vbTab & ThisChattingVisitor.ContactCountry & vbNewLine)
                strData.Append("BusinessAddressPostalCode" & vbTab & ThisChattingVisitor.ContactPostCode & vbNewLine)
                strData.Append("BusinessHomePage" & vbTab & ThisChattingVisitor.ContactWeb & vbNewLine)
                strData.Append("CompanyName" & vbTab & ThisChattingVisitor.ContactCompany & vbNewLine)
                strData.Append("Email1DisplayName" & vbTab & ThisChattingVisitor.ContactName & vbNewLine)
                strData.Append("FirstName" & vbTab & ThisChattingVisitor.ContactFirstName & vbNewLine)
                strData.Append("Surname" & vbTab & ThisChattingVisitor.ContactSurname & vbNewLine)

                sResult = oHandler.CreateContact(strData.ToString, txtEmail.Text)

                If sResult = "OK" Then
                    ' On success this extends the save's status, giving "Contact Information
                    ' Updated, Office 365 Contact Saved". A failure replaces the status with the
                    ' returned message.
                    txtSaveResult.Text = txtSaveResult.Text & ", Office 365 Contact Saved"
                Else
                    txtSaveResult.Text = sResult
                End If
            Else
                AskForConfirmation("Office 365", "Could not login to Office 365: " & sResult, False)
            End If

            oHandler = Nothing
        Catch
            SystemError("VisitorContactControl.btnOffice365Contact", "")
        End Try
    End Sub

    Private Sub SaveToWhosOn()
        Try

            ' If the visit detail is Nothing, this block raises before the visitor is touched, so
            ' the error handler runs and the status text is not set.
            With ThisChattingVisitor.Chat.ChatVisitDetail
                .ContactCity = txtCity.Text
                .ContactCompany = txtCompany.Text
                .ContactCountry = txtCountry.Text
                .ContactEmail = txtEmail.Text
                .ContactName = txtName.Text
                ' Notes go only to the visit detail, while the visitor object gets the other
                ' fields.
                .ContactNotes = txtNotes.Text
                .ContactStreet = txtAddress1.Text
                .ContactTelephone = txtTelephone.Text
                .ContactWebSite = txtWeb.Text
                .ContactZip = txtPostCode.Text
            End With

            With ThisChattingVisitor
                .ContactCity = txtCity.Text
                .ContactCompany = txtCompany.Text
                .ContactCountry = txtCountry.Text
                .ContactEmail = txtEmail.Text
                .ContactStreet = txtAddress1.Text
                .ContactTelephone = txtTelephone.Text
                .ContactWeb = txtWeb.Text
                .ContactPostCode = txtPostCode.Text
                .ContactName = txtName.Text
            End With

            ' This is called after both objects hold the new values, so the main window sees the
            ' edited contact.
            ApplicationMainWindow.VisitorContactClicked(ThisChattingVisitor)

            txtSaveResult.Text = "Contact Information Updated"
        Catch
            SystemError("VisitorContactControl.SaveToWhosOn", "")
        End Try
    End Sub

    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowYesNo As Boolean = True) As Boolean
        Try
            AskForConfirmation = False

            Dim oResult As MessageBoxResult
            Dim oButtons As MessageBoxButton
            Dim oIcon As MessageBoxImage
            Dim oReturnValue As MessageBoxResult

            ' With ShowYesNo False, an OK-only information box is shown, its result is OK and the
            ' function returns False. Callers in this class use it only as a notice and ignore the
            ' result.
            If ShowYesNo = False Then
                oIcon = MessageBoxImage.Asterisk
                oButtons = MessageBoxButton.OK
                oReturnValue = MessageBoxResult.OK
            Else
                oIcon = MessageBoxImage.Question
                oButtons = MessageBoxButton.YesNo
                oReturnValue = MessageBoxResult.Yes
            End If

            oResult = MessageBox.Show(Message, Heading, oButtons, oIcon, oReturnValue)

            If oResult = MessageBoxResult.Cancel Or oResult = MessageBoxResult.Yes Then AskForConfirmation = True
        Catch
            Return False
        End Try
    End Function

End Class
