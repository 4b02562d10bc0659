' The client's link to an Office 365 mailbox through Exchange Web Services: sign-in, the chat history folder, saved chats, sent transcripts and contacts.
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' Every call answers with text, "OK" or an ID on success, so the client needs no EWS types. Login
''' must come first; the client calls it again before each job on the same instance.
''' </summary>
Public Class clsWhosOnOffice365
    Private Service As ExchangeService

    ''' <summary>
    ''' An empty URL is looked up by autodiscover from the user's address. Returns "OK" or the error
    ''' text.
    ''' </summary>
    Public Function Login(URL As String, UserName As String, Password As String) As String
        Try
            Service = New ExchangeService(ExchangeVersion.Exchange2013_SP1)
            Service.Credentials = New WebCredentials(UserName, Password)
            If URL.Length > 0 Then
                Service.Url = New Uri(URL)
            Else
                Service.AutodiscoverUrl(UserName, AddressOf RedirectionUrlValidation)
            End If
            ' Nothing is sent until a request is made, so binding the mailbox root checks the URL
            ' and the credentials now.
            Folder.Bind(Service, WellKnownFolderName.MsgFolderRoot)
            Return "OK"
        Catch ex As Exception
            Service = Nothing
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Office 365 answers autodiscover with a redirection; only HTTPS ones are followed, since the
    ''' credentials go along.
    ''' </summary>
    Private Function RedirectionUrlValidation(RedirectionURL As String) As Boolean
        Return New Uri(RedirectionURL).Scheme = Uri.UriSchemeHttps
    End Function

    ''' <summary>
    ''' Returns the ID of the top-level folder of that name, made if missing, or "Error:" and the
    ''' reason.
    ''' </summary>
    Public Function CreateFolder(FolderName As String) As String
        Try
            Dim Found As FindFoldersResults = Service.FindFolders(WellKnownFolderName.MsgFolderRoot, New SearchFilter.IsEqualTo(FolderSchema.DisplayName, FolderName), New FolderView(1))
            If Found.Folders.Count > 0 Then Return Found.Folders(0).Id.UniqueId

            Dim NewFolder As New Folder(Service)
            NewFolder.DisplayName = FolderName
            NewFolder.Save(WellKnownFolderName.MsgFolderRoot)
            Return NewFolder.Id.UniqueId
        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Files the transcript in the folder as a mail item from the visitor to the mailbox user.
    ''' Returns "OK", or "Error:" and the reason.
    ''' </summary>
    Public Function AddChat(FolderID As String, VisitorName As String, Address As String, MailboxUser As String, Subject As String, HTML As String) As String
        Try
            Dim Message As New EmailMessage(Service)
            Message.Subject = Subject
            Message.Body = New MessageBody(BodyType.HTML, HTML)
            Message.From = New EmailAddress(VisitorName, Address)
            Message.ToRecipients.Add(MailboxUser)
            Message.Save(New FolderId(FolderID))
            Return "OK"
        Catch ex As Exception
            Return "Error:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends an HTML mail to comma-separated addresses and keeps a copy in Sent Items. Returns "OK"
    ''' or the error text.
    ''' </summary>
    Public Function SendMessage(SendTo As String, CC As String, BCC As String, Subject As String, Body As String, AttachmentPath As String) As String
        Try
            Dim Message As New EmailMessage(Service)
            Message.Subject = Subject
            Message.Body = New MessageBody(BodyType.HTML, Body)
            AddRecipients(Message.ToRecipients, SendTo)
            AddRecipients(Message.CcRecipients, CC)
            AddRecipients(Message.BccRecipients, BCC)
            ' The client passes the PDF's path even when making the PDF failed.
            If IO.File.Exists(AttachmentPath) Then Message.Attachments.AddFileAttachment(AttachmentPath)
            Message.SendAndSaveCopy()
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub AddRecipients(Recipients As EmailAddressCollection, Addresses As String)
        For Each Address As String In Split(Addresses, ",")
            If Trim(Address).Length > 0 Then Recipients.Add(Trim(Address))
        Next
    End Sub

    ''' <summary>
    ''' Fields holds "Field" TAB "Value" lines. The contact whose first address is Email is updated,
    ''' or a new one is made; empty values leave what it has. Returns "OK" or the error text.
    ''' </summary>
    Public Function CreateContact(Fields As String, Email As String) As String
        Try
            Dim ThisContact As Contact
            Dim Found As FindItemsResults(Of Item) = Service.FindItems(WellKnownFolderName.Contacts, New SearchFilter.IsEqualTo(ContactSchema.EmailAddress1, Email), New ItemView(1))
            If Found.Items.Count > 0 Then
                ' Search results carry only some properties, so the whole contact is bound.
                ThisContact = Contact.Bind(Service, Found.Items(0).Id)
            Else
                ThisContact = New Contact(Service)
                ' The address is the key for the next save, even when the fields leave it out.
                GetOrCreateNew(ThisContact.EmailAddresses, EmailAddressKey.EmailAddress1).Address = Email
            End If

            For Each Line As String In Split(Fields, vbCrLf)
                Dim Parts() As String = Split(Line, vbTab, 2)
                If Parts.Length < 2 OrElse Parts(1).Length = 0 Then Continue For
                Dim Value As String = Parts(1)
                Select Case Parts(0)
                    Case "Email1Address" : GetOrCreateNew(ThisContact.EmailAddresses, EmailAddressKey.EmailAddress1).Address = Value
                    Case "Email1DisplayName" : GetOrCreateNew(ThisContact.EmailAddresses, EmailAddressKey.EmailAddress1).Name = Value
                    Case "BusinessPhone" : ThisContact.PhoneNumbers(PhoneNumberKey.BusinessPhone) = Value
                    Case "BusinessAddress" : GetOrCreateNew(ThisContact.PhysicalAddresses, PhysicalAddressKey.Business).Street = Value
                    Case "BusinessAddressCity" : GetOrCreateNew(ThisContact.PhysicalAddresses, PhysicalAddressKey.Business).City = Value
                    Case "BusinessAddressCountry" : GetOrCreateNew(ThisContact.PhysicalAddresses, PhysicalAddressKey.Business).CountryOrRegion = Value
                    Case "BusinessAddressPostalCode" : GetOrCreateNew(ThisContact.PhysicalAddresses, PhysicalAddressKey.Business).PostalCode = Value
                    Case "BusinessHomePage" : ThisContact.BusinessHomePage = Value
                    Case "CompanyName" : ThisContact.CompanyName = Value
                    Case "FirstName" : ThisContact.GivenName = Value
                    Case "Surname" : ThisContact.Surname = Value
                End Select
            Next

            If Found.Items.Count > 0 Then
                ThisContact.Update(ConflictResolutionMode.AlwaysOverwrite)
            Else
                ThisContact.Save(WellKnownFolderName.Contacts)
            End If
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
