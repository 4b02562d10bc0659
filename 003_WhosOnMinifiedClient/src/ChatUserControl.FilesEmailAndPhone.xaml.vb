' Handles the chat control's file sending, emoji picker, transcript emailing, phone callback, tab
' switching and previous-chats panel. A file picked in the dialog goes through UploadNew, which
' checks its size and duplicates and decides single use, then stores the paths in strUploadingFile
' and starts UploadTimer; that timer's tick calls DoUpload, which uploads each file and sends it
' to the visitor. Transcript emailing follows the same deferred pattern: the send button validates
' the addresses and sets blnTranscriptSending, and SendTimer's tick runs SendEmail, whose Finally
' block clears the flag. Opening one popup closes the others it competes with and starts
' PopupOpenedTimer. Most handlers exit when ThisChattingVisitor is Nothing and report exceptions
' through Globals.SystemError.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32

Partial Public Class ChatUserControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Picking an entry in the file list sends that file. With WhosOnIs18Server the list item
    ''' carries a hashed name, so the stored document is looked up to get its real file name and
    ''' URL; otherwise the entry's FileName is sent with an empty URL. PopupFiles closes even when
    ''' nothing is selected.
    ''' </summary>
    Private Sub ListFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListFiles.SelectionChanged
        Try
            PopupFiles.IsOpen = False
            If ListFiles.SelectedItem Is Nothing Then Exit Sub
            If ThisChattingVisitor Is Nothing Then Exit Sub
            Dim x As clsUploadedFileListView = TryCast(ListFiles.SelectedItem, clsUploadedFileListView)
            If x IsNot Nothing Then
                If Globals.WhosOnIs18Server Then
                    ' If the hashed name matches no stored document, nothing is sent.
                    Dim doc As WhosOnClientCore.clsUserUploadedFile = WhosOn.UserUploadedFiles.DocumentFromHashedFileName(x.HashedFileName)
                    If doc IsNot Nothing Then
                        SendFile(doc.FileName, doc.URL)
                    End If
                Else
                    SendFile(x.FileName, "")
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.ListFiles_SelectionChanged", "")
        End Try
    End Sub

    ''' <summary>
    ''' Called from the list selection and from UploadComplete. Without WhosOnIs18Server the
    ''' operator must confirm before WhosOn.SendFile runs. With it, confirmation is skipped when the
    ''' chat partner is another operator. FillNewLines afterwards refreshes the chat lines.
    ''' </summary>
    Private Sub SendFile(Filename As String, URL As String)
        Try
            If Globals.WhosOnIs18Server = False Then
                ' Globals.TextString fills the %VALUE% placeholder in the default text with
                ' Filename.
                If AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileMessage", "Do you want to send the file %VALUE%?%CRLF%%CRLF%The visitor will be able to download the file via their chat window.", Filename, "", ""), True, MessageBoxImage.None) Then
                    WhosOn.SendFile(ThisChattingVisitor, Filename, "")
                    FillNewLines()
                End If
            Else
                ' Only visitor chats ask for confirmation on this path. Declining exits before
                ' anything is sent.
                If ThisChattingVisitor.IsOtherOperator = False Then
                    If AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileMessage", "Do you want to send the file %VALUE%?%CRLF%%CRLF%The visitor will be able to download the file via their chat window.", Filename, "", ""), True, MessageBoxImage.None) = False Then Exit Sub
                End If
                ' URL is passed through unchanged. It is empty when this is called from
                ' UploadComplete.
                WhosOn.SendFile(ThisChattingVisitor, Filename, URL)
                FillNewLines()
            End If
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.SendFile", "")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the chat lines, then offers ThisChattingVisitor.LastUploadedFile through SendFile,
    ''' so the usual confirmation rules apply. The URL is always empty here.
    ''' </summary>
    Public Sub UploadComplete()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            FillNewLines()
            SendFile(ThisChattingVisitor.LastUploadedFile, "")
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.UploadComplete", "")
        End Try
    End Sub


    Private Sub btnUploadNew_Click(sender As Object, e As RoutedEventArgs) Handles btnUploadNew.Click

        ShowUploadNew()

    End Sub

    ''' <summary>
    ''' Closes the files popup, then opens the file dialog only when the chat is not MonitoredByMe
    ''' and BorderSendTextVisibility is Visible. In any other case it does nothing.
    ''' </summary>
    Private Sub ShowUploadNew()
        Try
            PopupFiles.IsOpen = False
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.MonitoredByMe Then Exit Sub
            If BorderSendTextVisibility = Visibility.Visible Then
                Dim ofdMyFileDialog As New OpenFileDialog()
                ' ShowDialog returns Nullable(Of Boolean). Cancel or close gives False, or
                ' Nothing, which If treats as False, so no upload starts.
                If ofdMyFileDialog.ShowDialog() Then
                    Dim filefullPath As String
                    filefullPath = ofdMyFileDialog.FileName

                    ' The dialog yields a single path here, although UploadNew also accepts
                    ' several tab-separated paths.
                    If filefullPath.Length > 0 Then
                        UploadNew(filefullPath)
                    End If
                End If
            End If
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.btnUploadNew", "")
        End Try
    End Sub

    ''' <summary>
    ''' Validates each tab-separated path, then queues the whole set for DoUpload. It returns False
    ''' without queuing when FileInfo is Nothing, a file exceeds its size limit, the operator
    ''' declines a duplicate, or an exception occurs. The first failing file stops the whole set.
    ''' Entries of length 0 or 1 are skipped. Example: "C:\a.txt&lt;TAB&gt;C:\b.png" checks both
    ''' files, and with WhosOnIs18Server b.png sets blnImage.
    ''' </summary>
    Private Function UploadNew(FileNames As String) As Boolean
        Try
            Dim blnImage As Boolean
            For Each FileName As String In FileNames.Split(Convert.ToChar(vbTab))
                If FileName.Length > 1 Then
                    Dim info As FileInfo = My.Computer.FileSystem.GetFileInfo(FileName)
                    If info IsNot Nothing Then
                        If Globals.WhosOnIs18Server = False Then
                            ' Without WhosOnIs18Server the limit is 2,000,000 bytes. With it, the
                            ' limit is 10,000,000 bytes, and "10mb" is passed as the second text
                            ' value.
                            If info.Length > 2000000 Then
                                AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileTooLarge", "The file %VALUE% is too large. Max %VALUE2%", FileName, "", ""), False, MessageBoxImage.None)
                                Return False
                            End If
                        Else
                            If info.Length > 10000000 Then
                                AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileTooLarge", "The file %VALUE% is too large. Max %VALUE2%", FileName, "10mb", ""), False, MessageBoxImage.None)
                                Return False
                            End If
                            ' Removes everything up to the last backslash to get the bare name, so
                            ' "C:\Docs\a.pdf" becomes "a.pdf". Asks before uploading when that
                            ' name is already among UserUploadedFiles.
                            If WhosOn.UserUploadedFiles.DocumentFromFileName(FileName.Remove(0, FileName.LastIndexOf("\") + 1)) IsNot Nothing Then
                                If AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("lblOptionsFileExists", "File already uploaded. Do you want to upload another copy?", "", "", ""), True, MessageBoxImage.None) = False Then
                                    Return False
                                End If
                            End If
                            ' blnImage becomes True if any file in the set is an image, checked
                            ' only on the WhosOnIs18Server path. It then suppresses the single-use
                            ' question for the whole set.
                            If Globals.IsImageFileType(FileName) Then
                                blnImage = True
                            End If
                        End If
                    Else
                        Return False
                    End If
                End If
            Next FileName
            ' Reset before deciding, so an earlier set's choice never carries over.
            blnUploadingFileSingleUse = False
            ' Single use is decided only with WhosOnIs19Server, for visitor chats and when no
            ' image is in the set. For CanSendSingleUseFiles, 0 asks the operator (declining
            ' leaves False), 1 forces single use and 2 disables it. Any other value leaves the
            ' flag False.
            If Globals.WhosOnIs19Server And ThisChattingVisitor.IsOtherOperator = False And blnImage = False Then
                Select Case Globals.MyConnectedUser.Rights.CanSendSingleUseFiles
                    Case 0 'optional
                        If AskForConfirmation(Globals.DefaultTextStrings.SendFile, Globals.TextString("txtSendFileSingleUse", "Delete file(s) after the visitor has downloaded?", "", "", ""), True, MessageBoxImage.None) Then
                            blnUploadingFileSingleUse = True
                            Exit Select
                        End If
                    Case 1 'always
                        blnUploadingFileSingleUse = True
                    Case 2
                        blnUploadingFileSingleUse = False
                End Select
            End If
            ' Tabs become commas for display, so "C:\a.txt<TAB>C:\b.txt" is shown as
            ' "C:\a.txt,C:\b.txt".
            ThisChattingVisitor.Chat.AddLine(Globals.TextString("txtUploadingFile", "Uploading File: %VALUE%", FileNames.Replace(vbTab, ","), "", ""), True)
            FillNewLines()
            ' strUploadingFile and blnUploadingFileSingleUse are the state DoUpload reads. The
            ' upload itself runs on UploadTimer's tick, after this method has returned.
            strUploadingFile = FileNames

            UploadTimer.Start()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The timer is stopped before DoUpload, so each queued set is uploaded once per start. On
    ''' Error Resume Next lets DoUpload run even if Stop raises.
    ''' </summary>
    Private Sub UploadTimer_Tick(sender As Object, e As EventArgs)
        On Error Resume Next
        UploadTimer.Stop()
        DoUpload()
    End Sub

    ''' <summary>
    ''' Uploads each queued path. With WhosOnIs18Server each file goes to DocumentSaveOnServer. The
    ''' returned status is then passed as the URL when the bare file name is sent to the visitor.
    ''' Otherwise WhosOn.UploadFile handles the file. The Finally block clears the queued state on
    ''' every exit, including Exit Sub and exceptions.
    ''' </summary>
    Private Sub DoUpload()
        Try

            Dim ThisFile As String = strUploadingFile
            If ThisFile.Length > 0 Then
                For Each FileName As String In strUploadingFile.Split(Convert.ToChar(vbTab))
                    ThisFile = FileName
                    If ThisFile.Length > 1 Then
                        If Globals.WhosOnIs18Server Then
                            Dim site As WhosOnClientCore.clsSite = Nothing
                            ' The site stays Nothing when there is no visitor or the visitor has
                            ' no Site. It is passed to DocumentSaveOnServer as is.
                            If ThisChattingVisitor IsNot Nothing Then
                                If ThisChattingVisitor.Site IsNot Nothing Then
                                    site = ThisChattingVisitor.Site
                                End If
                            End If
                            ' Single use is recomputed per file. Images are never single use, and
                            ' CanSendSingleUseFiles = 2 overrides the choice made in UploadNew.
                            Dim blnMakeSingleUse As Boolean = blnUploadingFileSingleUse
                            If blnMakeSingleUse AndAlso Globals.IsImageFileType(ThisFile) Then blnMakeSingleUse = False
                            If Globals.MyConnectedUser.Rights.CanSendSingleUseFiles = 2 Then blnMakeSingleUse = False
                            Dim strUploadStatus As String = WhosOn.DocumentSaveOnServer(ThisFile, blnMakeSingleUse, site)
                            ' An error status has the form "Error [message]". Mid is 1-based, so
                            ' dropping the first 7 characters and then the last one leaves the
                            ' message: "Error [Disk full]" becomes "Disk full". The message is
                            ' shown, added to the chat, and the remaining files in the set are not
                            ' uploaded.
                            If Mid(strUploadStatus, 1, 7) = "Error [" Then
                                strUploadStatus = Mid(strUploadStatus, 8)
                                strUploadStatus = Mid(strUploadStatus, 1, strUploadStatus.Length - 1)
                                AskForConfirmation(Globals.DefaultTextStrings.SendFile, strUploadStatus, False, MessageBoxImage.None)
                                ThisChattingVisitor.Chat.AddLine(strUploadStatus, True)
                                FillNewLines()
                                Exit Sub
                            End If
                            ' Same backslash strip as in UploadNew, so the visitor gets "a.pdf"
                            ' rather than the local path.
                            ThisFile = ThisFile.Remove(0, ThisFile.LastIndexOf("\") + 1)
                            ' The file list and chat lines are refreshed only when SendFile
                            ' reports success.
                            If WhosOn.SendFile(ThisChattingVisitor, ThisFile, strUploadStatus) Then
                                FillFiles()
                                FillNewLines()
                            End If
                        Else
                            ' The upload goes to WhosOn.UploadFile with the full local path;
                            ' nothing is sent to the visitor here.
                            WhosOn.UploadFile(ThisChattingVisitor, ThisFile)
                        End If
                    End If
                Next FileName
            End If

        Catch ex As Exception
            Globals.SystemError("ChatUserControl.DoUpload", "")
        Finally
            blnUploadingFileSingleUse = False
            strUploadingFile = ""
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the emoji list from a fixed space-separated string. Errors are swallowed, so a
    ''' failure leaves the list empty or partly filled.
    ''' </summary>
    Private Sub FillEmoji()
        Try
            ListEmoji.Items.Clear()

            LoadEmoticon("🙂 😀 😁 😂 😃 😄 😅 😆 😇 😉 😊 😋 😌 😍 😎 😉 😏 😔 😐 😑 😶 😕 😖 😗 😘 😙 😚 👄 😛 😜 😝 😞 😟 😓 😠 😢 😭 😦 😧 😨 😩 😬 🙁 😮 😲 😱 😷 😴 👍 👎 👌 👏 ❤")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadEmoticon(Smiley As String)
        Try
            ' Splitting on single spaces yields empty entries where spaces repeat. Those are
            ' skipped, and the rest are added in string order.
            Dim Emoticon As String() = Smiley.Split(" ")
            For Idx As Integer = 0 To Emoticon.Count - 1
                If Emoticon(Idx).Length > 0 Then
                    ListEmoji.Items.Add(Emoticon(Idx))
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the picker. Clearing SelectedItem lets the same emoji be chosen again, because
    ''' reselecting an already selected item raises no SelectionChanged. Opening the picker closes
    ''' the file and field popups and starts PopupOpenedTimer.
    ''' </summary>
    Private Sub btnEmoji_Click(sender As Object, e As RoutedEventArgs) Handles btnEmoji.Click
        PopupEmoji.IsOpen = Not PopupEmoji.IsOpen
        ListEmoji.SelectedItem = Nothing
        If PopupEmoji.IsOpen Then
            PopupFiles.IsOpen = False
            PopupFields.IsOpen = False
            PopupOpenedTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Appends the chosen emoji to the operator's current typed text, adding one space unless the
    ''' text is empty or already ends in a space. For example, "Hi" becomes "Hi 🙂" and "Hi " also
    ''' becomes "Hi 🙂". SetText then puts the result in the input. The popup closes even without a
    ''' visitor.
    ''' </summary>
    Private Sub ListEmoji_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListEmoji.SelectionChanged
        Try
            If ListEmoji.SelectedItem Is Nothing Then Exit Sub
            If ThisChattingVisitor IsNot Nothing Then
                Dim CurrentText As String = ThisChattingVisitor.Chat.CurrentOperatorTypedText
                If CurrentText.Length > 0 Then
                    ' Mid with start CurrentText.Length and length 1 reads the last character.
                    If Mid(CurrentText, CurrentText.Length, 1) <> " " Then CurrentText = CurrentText + " "
                End If
                CurrentText = CurrentText + ListEmoji.SelectedItem.ToString
                SetText(CurrentText, "", False)
            End If
            PopupEmoji.IsOpen = False
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.ListEmoji_SelectionChanged", "")
        End Try
    End Sub

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        ShowTranscriptSend()
    End Sub

    ''' <summary>
    ''' Toggles the email popup for visitor chats only and closes the callback popup. On opening, it
    ''' clears the sending flag and notifies both visibility properties. It fills only empty fields
    ''' from the operator's from address, the visitor's ContactEmail and TranscriptSubject, so text
    ''' typed earlier is kept between openings.
    ''' </summary>
    Private Sub ShowTranscriptSend()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.IsOtherOperator Then Exit Sub
            PopupCallback.IsOpen = False
            PopupEmail.IsOpen = Not PopupEmail.IsOpen
            If PopupEmail.IsOpen Then
                blnTranscriptSending = False
                FirePropertyChanged("TranscriptSendingVisibility")
                FirePropertyChanged("TranscriptSendingVisibilityNot")
                If txtEmailFrom.Text.Length = 0 Then
                    txtEmailFrom.Text = Globals.MyConnectedUser.EmailAddressFrom
                End If
                If txtEmailTo.Text.Length = 0 Then
                    txtEmailTo.Text = ThisChattingVisitor.ContactEmail
                End If
                If txtSubject.Text.Length = 0 Then
                    txtSubject.Text = ThisChattingVisitor.TranscriptSubject
                End If
                ' Focus goes to the To box even when it was prefilled.
                txtEmailTo.Focus()
                PopupOpenedTimer.Start()
            End If
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.btnEmail", "")
        End Try
    End Sub

    ''' <summary>
    ''' The From field is collapsed when Office365Enabled. That path neither validates nor uses
    ''' EmailFrom.
    ''' </summary>
    Public ReadOnly Property TranscriptFromVisibility As Visibility
        Get
            If Globals.Office365Enabled Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Constant height; TranscriptOffset below returns its negative, -180.
    ''' </summary>
    Public ReadOnly Property TranscriptHeight As Integer
        Get
            Return 180
        End Get
    End Property

    Public ReadOnly Property TranscriptOffset As Integer
        Get
            Return -180
        End Get
    End Property

    ''' <summary>
    ''' This property and TranscriptSendingVisibilityNot are complements: exactly one is Visible,
    ''' depending on blnTranscriptSending. The email popup, the send button and SendEmail raise
    ''' PropertyChanged for both names after changing the flag.
    ''' </summary>
    Public ReadOnly Property TranscriptSendingVisibility As Visibility
        Get
            If blnTranscriptSending Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property TranscriptSendingVisibilityNot As Visibility
        Get
            If blnTranscriptSending = False Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stopped before SendEmail so one button press gives one send.
    ''' </summary>
    Private Sub SendTimer_Tick(sender As Object, e As EventArgs)
        SendTimer.Stop()
        SendEmail()
    End Sub

    Private Sub btnEmailCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnEmailCancel.Click

        PopupEmail.IsOpen = False

    End Sub

    ''' <summary>
    ''' Checks the addresses only for emptiness and an "@". Without Office365Enabled both From and
    ''' To need one; with it only To is checked. On success it sets the sending flag and notifies
    ''' both visibility properties. SendEmail then runs on SendTimer's tick.
    ''' </summary>
    Private Sub btnEmailSend_Click(sender As Object, e As RoutedEventArgs) Handles btnEmailSend.Click

        Try
            If Globals.Office365Enabled = False Then
                If txtEmailFrom.Text.Length = 0 Or txtEmailTo.Text.Length = 0 Or
                        txtEmailTo.Text.IndexOf("@") = -1 Or txtEmailFrom.Text.IndexOf("@") = -1 Then
                    AskForConfirmation(Globals.TextString("txtSendTranscript", "Send Transcript", "", "", ""), Globals.TextString("txtSendTranscriptNoAddress", "You must enter the From and To addresses.", "", "", ""), False, MessageBoxImage.None)
                    Exit Sub
                End If
            Else
                If txtEmailTo.Text.Length = 0 Or
                        txtEmailTo.Text.IndexOf("@") = -1 Then
                    AskForConfirmation(Globals.TextString("txtSendTranscript", "Send Transcript", "", "", ""), Globals.TextString("txtSendTranscriptNoAddress", "You must enter the From and To addresses.", "", "", ""), False, MessageBoxImage.None)
                    Exit Sub
                End If
            End If
            blnTranscriptSending = True
            FirePropertyChanged("TranscriptSendingVisibility")
            FirePropertyChanged("TranscriptSendingVisibilityNot")
            SendTimer.Start()
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.btnEmailSend", "")
        End Try

    End Sub

    ''' <summary>
    ''' Saves the PDF choice to My.Settings, optionally builds a PDF, then sends through the
    ''' clsWhosOnOffice365 client or WhosOn.SendTranscript. It then adds a local operator chat line.
    ''' Early exits after a failed login or send skip closing the popup, but the Finally block still
    ''' clears the sending flag.
    ''' </summary>
    Public Sub SendEmail()
        Try
            Dim blnPDF As Boolean
            ' IsChecked is Nullable(Of Boolean); an indeterminate Nothing counts as unchecked.
            If chkPDF.IsChecked Then
                blnPDF = True
            Else
                blnPDF = False
            End If
            My.Settings.PDFTranscript = blnPDF
            Dim EmailTo As String = txtEmailTo.Text
            EmailTo = EmailTo.Replace(";", ",")
            EmailTo.Split(",")
            Dim EmailFrom As String = txtEmailFrom.Text
            EmailFrom = EmailFrom.Replace(";", ",")
            EmailFrom.Split(",")
            Dim strPDFFile As String = ""
            Dim blnPDFExists As Boolean
            ' A local PDF is built only when the licence has Version18 or Office365Enabled is set.
            ' Any existing file of the same name is deleted first, so blnPDFExists reflects this
            ' run. PDF errors are reported through SystemError but do not stop the email.
            If blnPDF AndAlso (WhosOn.ServerLicence.Capabilities.Version18 Or Globals.Office365Enabled) Then
                Try
                    ' The file is TranscriptFileName plus ".pdf" in the user's application data
                    ' folder.
                    strPDFFile = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\" & ThisChattingVisitor.TranscriptFileName & ".pdf"
                    If My.Computer.FileSystem.FileExists(strPDFFile) Then
                        My.Computer.FileSystem.DeleteFile(strPDFFile)
                    End If
                    HTMLToPDF.CreatePDFFromHTML(ThisChattingVisitor.Chat.ChatHTML(True, "", "", False, ""), strPDFFile, "", "", "A4")
                    blnPDFExists = My.Computer.FileSystem.FileExists(strPDFFile)
                Catch ex As Exception
                    Globals.SystemError("ChatUserControl.btnEmailSend_PDF", "")
                End Try
            End If
            If Globals.Office365Enabled Then
                Dim x As New WhosOnOffice365.clsWhosOnOffice365
                Dim Stat As String = x.Login(Globals.Office365URL, Globals.Office365Username, Globals.Office365Password)
                If Stat = "OK" Then
                    Dim Body As String
                    ' With a PDF the body is the "Please find attached" text joined to
                    ' TranscriptSubject. Without one the chat HTML is the body. strPDFFile is
                    ' passed as the attachment either way and is empty when no PDF was requested.
                    If blnPDFExists Then
                        Body = Globals.TextString("txtPleaseFindAttached", "Please find attached", "", "", "") & ThisChattingVisitor.TranscriptSubject
                    Else
                        Body = ThisChattingVisitor.Chat.ChatHTML(False, "", "", False, "")
                    End If
                    Stat = x.SendMessage(EmailTo, Globals.Office365CCSentTrancripts, "", txtSubject.Text, Body, strPDFFile)
                    If Stat <> "OK" Then
                        AskForConfirmation("Office 365", "Could not send message via Office 365: " & Stat, False, MessageBoxImage.None)
                        Exit Sub
                    End If
                Else
                    AskForConfirmation("Office 365", "Could not log in to Office 365", False, MessageBoxImage.None)
                    Exit Sub
                End If
                x = Nothing
            Else
                ' Without Office365Enabled the PDF flag goes to SendTranscript as chosen, whether
                ' or not a local PDF was built.
                WhosOn.SendTranscript(ThisChattingVisitor, EmailTo, EmailFrom, txtSubject.Text, False, blnPDF)
            End If
            ' The notice is added straight to ChatLines as a new operator line rather than sent
            ' with SendChatMessage. FillNewLines then displays it.
            Dim ThisChatLine As New WhosOnClientCore.clsChatLine(ThisChattingVisitor.CurrentTime)
            ThisChatLine.Text = Globals.TextString("txtTranscriptEmailedTo", "Transcript Emailed To", "", "", "") & " " & txtEmailTo.Text
            ThisChatLine.IsOperator = True
            ThisChatLine.IsNew = True
            ThisChatLine.OperatorName = Globals.MyConnectedUser.MyName
            ThisChattingVisitor.Chat.ChatLines.Add(ThisChatLine)
            FillNewLines()
            ' The To text becomes the visitor's ContactEmail only when none was known. Both bound
            ' email properties are then refreshed.
            If ThisChattingVisitor.ContactEmail.Length = 0 Then
                ThisChattingVisitor.ContactEmail = txtEmailTo.Text
                FirePropertyChanged("VisitorEmail")
                FirePropertyChanged("EmailVisibility")
            End If
            PopupEmail.IsOpen = False
            FocusTimer.Start()
        Catch ex As Exception
            ' Err.Description holds the caught exception's message here.
            AskForConfirmation("Error", "Could not send email: " & Err.Description, False, MessageBoxImage.None)
        Finally
            blnTranscriptSending = False
            FirePropertyChanged("TranscriptSendingVisibility")
            FirePropertyChanged("TranscriptSendingVisibilityNot")
        End Try

    End Sub

    Private Sub BtnPhone_Click(sender As Object, e As RoutedEventArgs) Handles btnPhone.Click

        ShowTelephoneCall()

    End Sub

    ''' <summary>
    ''' Requires only a non-empty number. When the site's MitelMicollabPhone flag is set, the number
    ''' is dialled through Commander.Dial and treated as a success. Otherwise CallBackStart asks the
    ''' server for a callback with the number and the txtPhoneSay text, and its Boolean decides
    ''' success.
    ''' </summary>
    Private Sub BtnCall_Click(sender As Object, e As RoutedEventArgs) Handles btnCall.Click

        Try
            If txtPhoneNumber.Text.Length = 0 Then
                AskForConfirmation(Globals.TextString("txtCall", "Call", "", "", ""), Globals.TextString("txtCallNoNumber", "You must enter a valid telephone number.", "", "", ""), False, MessageBoxImage.None)
                Exit Sub
            End If
            Dim Stat As Boolean
            Dim strStatusMessage As String = Globals.TextString("txtCallBackStarted", "Call started", "", "", "") & " " & txtPhoneNumber.Text
            If ThisChattingVisitor.Site.MitelMicollabPhone Then
                Stat = True
                Commander.Dial(txtPhoneNumber.Text)
            Else
                Stat = WhosOn.CallBackStart(ThisChattingVisitor.Site, ThisChattingVisitor.ChatUID, txtPhoneNumber.Text, txtPhoneSay.Text)
            End If
            ' While the chat is open the status goes to the visitor through SendChatMessage. Once
            ' closed, it is added only as a local operator line. The popup closes whether or not
            ' the call started.
            If Stat Then
                If ThisChattingVisitor.Chat.IsClosed = False Then
                    WhosOn.SendChatMessage(ThisChattingVisitor, strStatusMessage)
                Else
                    Dim ThisChatLine As New WhosOnClientCore.clsChatLine(ThisChattingVisitor.CurrentTime)
                    ThisChatLine.Text = strStatusMessage
                    ThisChatLine.IsOperator = True
                    ThisChatLine.OperatorName = Globals.MyConnectedUser.MyName
                    ThisChatLine.IsNew = True
                    ThisChattingVisitor.Chat.ChatLines.Add(ThisChatLine)
                End If
                FillNewLines()
                ' As with email, the number is stored only when the visitor had no telephone yet.
                If ThisChattingVisitor.ContactTelephone.Length = 0 Then
                    ThisChattingVisitor.ContactTelephone = txtPhoneNumber.Text
                    FirePropertyChanged("VisitorPhone")
                    FirePropertyChanged("PhoneVisibility")
                End If
            End If
            PopupCallback.IsOpen = False
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.btnCall", "")
        End Try

    End Sub

    Private Sub BtnCallCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCallCancel.Click

        ' Errors are ignored here.
        On Error Resume Next
        PopupCallback.IsOpen = False

    End Sub

    ''' <summary>
    ''' Mirrors ShowTranscriptSend for the callback popup: visitor chats only, closes the email
    ''' popup, and toggles. It prefills only empty boxes, with ContactTelephone and with the site's
    ''' TwilioCallbackSay passed through ChatTextReplacements.
    ''' </summary>
    Private Sub ShowTelephoneCall()
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.IsOtherOperator Then Exit Sub
            PopupEmail.IsOpen = False
            PopupCallback.IsOpen = Not PopupCallback.IsOpen
            If PopupCallback.IsOpen Then
                blnTranscriptSending = False
                If txtPhoneNumber.Text.Length = 0 Then
                    txtPhoneNumber.Text = ThisChattingVisitor.ContactTelephone
                End If
                If txtPhoneSay.Text.Length = 0 Then
                    txtPhoneSay.Text = ThisChattingVisitor.ChatTextReplacements(ThisChattingVisitor.Site.TwilioCallbackSay)
                End If
                txtPhoneNumber.Focus()
                PopupOpenedTimer.Start()
            End If
        Catch ex As Exception
            Globals.SystemError("ShowTelephoneCall", "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills each tab's browser only when that tab becomes selected. Each tab is checked for
    ''' Nothing first, and errors are swallowed.
    ''' </summary>
    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Tabs.SelectionChanged
        Try
            If Tabs.SelectedItem IsNot Nothing Then
                If TabFollow IsNot Nothing Then
                    If TabFollow.IsSelected Then
                        FillBrowser()
                    End If
                End If
                If TabCRM IsNot Nothing Then
                    If TabCRM.IsSelected Then
                        FillCRMBrowser()
                    End If
                End If
                If TabCustom IsNot Nothing Then
                    If TabCustom.IsSelected Then
                        FillCustomBrowser()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets both the saved setting and the global flag, refreshes FollowVisibility, refills the
    ''' browser and then switches back to the conversation tab.
    ''' </summary>
    Private Sub btnFollowPopout_Click(sender As Object, e As RoutedEventArgs) Handles btnFollowPopout.Click
        Try
            My.Settings.BrowserPopout = True
            Globals.FollowBrowserPopout = True
            FirePropertyChanged("FollowVisibility")
            FillBrowser()
            TabConversation.IsSelected = True
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.btnFollowPopout", "")
        End Try
    End Sub

    ''' <summary>
    ''' Visible only for a visitor chat, not another operator, with at least one previous chat.
    ''' </summary>
    Public ReadOnly Property PreviousChatsVisibility As Visibility
        Get
            If ThisChattingVisitor Is Nothing = False Then
                If ThisChattingVisitor.PreviousChats.Count > 0 And ThisChattingVisitor.IsOtherOperator = False Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' The first call creates colPreviousChatsListView, binds it, and adds a descending sort on
    ''' Dated and grouping by GroupHeading to the default view. Later calls only update the existing
    ''' list, so the sort and grouping are not added twice. Items must be cleared before ItemsSource
    ''' is set, because WPF rejects ItemsSource while Items holds entries.
    ''' </summary>
    Private Sub FillPreviousChats()
        Try
            If ThisChattingVisitor.PreviousChats.Count > 0 Then
                blnPreviousChatsFilled = True
            End If
            If ListViewPreviousChats Is Nothing Then
                ListViewPreviousChats = New colPreviousChatsListView
                ListViewPreviousChats.ThisSite = ThisChattingVisitor.Site
                ListPreviousChats.Items.Clear()
                ListPreviousChats.ItemsSource = ListViewPreviousChats
                ViewPreviousChats = CollectionViewSource.GetDefaultView(ListPreviousChats.ItemsSource)
                Dim sort As New System.ComponentModel.SortDescription("Dated", System.ComponentModel.ListSortDirection.Descending)
                ViewPreviousChats.SortDescriptions.Add(sort)
                Dim groupDescription As System.Windows.Data.PropertyGroupDescription = New System.Windows.Data.PropertyGroupDescription("GroupHeading")
                ViewPreviousChats.GroupDescriptions.Add(groupDescription)
            End If
            ListViewPreviousChats.UpdateForSingleVisitor(ThisChattingVisitor.PreviousChats)
            ListPreviousChats.UpdateLayout()
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.FillPreviousChats", "")
        End Try
    End Sub

    Public Sub UpdatePreviousChat(ThisPreviousChat As WhosOnClientCore.clsPreviousChat)
        Try
            ' Exits only when a previous chat is already shown and this update is for a different
            ' ChatUID. When nothing is shown, any chat is displayed.
            If ThisPreviousChat.ChatUID <> PreviousChatSelectedChatUID And PreviousChatVisible = True Then Exit Sub
            PreviousChatView.ThisChattingVisitor = ThisChattingVisitor
            PreviousChatView.ThisPreviousChat = ThisPreviousChat
            PreviousChatView.ChatControl = Me
            PreviousChatView.WhosOn = WhosOn
            ' The view receives the visitor, the chat, this control and WhosOn before FillChat
            ' runs.
            PreviousChatView.FillChat()
            PreviousChatVisible = True
            FirePropertyChanged("PreviousChatVisibility")
            ' Layout is updated before ScrollIntoView so the selected row can be located after the
            ' panel appears.
            ListPreviousChats.UpdateLayout()
            If ListPreviousChats.SelectedItem IsNot Nothing Then
                ListPreviousChats.ScrollIntoView(ListPreviousChats.SelectedItem)
            End If
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.UpdatePreviousChat", "")
        End Try
    End Sub

    Public ReadOnly Property PreviousChatVisibility As Visibility
        Get
            If PreviousChatVisible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Hides the panel and clears PreviousChatSelectedChatUID, so the next UpdatePreviousChat is
    ''' accepted for any chat. The selected list row is then scrolled back into view.
    ''' </summary>
    Public Sub PreviousChatWindowClose()
        Try
            PreviousChatVisible = False
            PreviousChatSelectedChatUID = ""
            FirePropertyChanged("PreviousChatVisibility")
            ListPreviousChats.UpdateLayout()
            If ListPreviousChats.SelectedItem IsNot Nothing Then
                ListPreviousChats.ScrollIntoView(ListPreviousChats.SelectedItem)
            End If
        Catch ex As Exception
            Globals.SystemError("ChatUserControl.PreviousChatWindowClose", "")
        End Try
    End Sub

End Class
