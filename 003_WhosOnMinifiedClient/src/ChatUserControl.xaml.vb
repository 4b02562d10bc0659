' Chat panel for one conversation, either with a visitor or with another operator, held in
' ThisChattingVisitor and shared by every method here. The constructor wires the XAML, the command
' bindings and a set of stopped dispatcher timers. FillChat then rebuilds the transcript and sets
' which controls are visible for the current chat. Operator input goes from SendCurrentText to
' SendThis, which handles an on-demand field request, an attached document and links before
' sending the plain message. Read-only properties feed the XAML bindings and are re-read through
' FirePropertyChanged or Refresh once a fill completes.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports WhosOnClientCore
Imports System.Windows
Imports System.Windows.Input

Partial Public Class ChatUserControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Declared WithEvents so its Handles clauses are live; it has no value until a chat needs it.
    ''' </summary>
    Private WithEvents TransferView As ChatTransferControl
    ''' <summary>
    ''' Created lazily in FillChat, and only for operator chats where the user has the chat store
    ''' right; its SearchRequested event drives SearchChat_SearchRequested.
    ''' </summary>
    Private WithEvents SearchChat As SearchInputControl
    ''' <summary>
    ''' Starts empty; Friend so other classes in the assembly can read or set the selected previous
    ''' chat.
    ''' </summary>
    Friend PreviousChatSelectedChatUID As String = ""
    Private PreviousChatView As New PreviousChatControl
    Private CannedResponsesSelect As New CannedResponsesControl
    ''' <summary>
    ''' Pulls the next batch of earlier lines into the transcript, using the paging state on
    ''' ThisChattingVisitor.
    ''' </summary>
    Private Sub BtnLoadMore_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadMore.Click
        LoadMore()
    End Sub
    ''' <summary>
    ''' Only a changed search string does anything. It resets the paging state (lowest loaded line
    ''' ID back to 0, not all lines loaded) and clears both the visible lines and the model's lines,
    ''' so LoadMore starts again from the newest lines under the new filter. A repeated search of
    ''' the same text is ignored.
    ''' </summary>
    Private Sub SearchChat_SearchRequested(Text As String) Handles SearchChat.SearchRequested
        Try
           If Text <> ThisChattingVisitor.ChatSearchText Then
               ThisChattingVisitor.ChatSearchText = Text
               ThisChattingVisitor.IsOtherOperatorLowestLineID = 0
               ThisChattingVisitor.IsOtherOperatorLoadedAllLines = false
               ChatLines.Clear()
               ThisChattingVisitor.Chat.ChatLines.Clear()
               LoadMore()
           End If
        Catch ex As Exception
            SystemError("ChatUserControl.SearchChat", "")
        End Try
    End Sub
    Private Sub WritePhoneEvent(Message As String)
        ' Phone events are logged as new lines from this operator, stamped with the chat's current
        ' time, so they show in the transcript like sent text.
        Dim lineNew = New clsChatLine(ThisChattingVisitor.CurrentTime()) With {.Text = Message, .IsOperator = True, .OperatorName = MyConnectedUser.MyName, .IsNew = True}
        ThisChattingVisitor.Chat.ChatLines.Add(lineNew)
        ' The line is added to the model straight away, but the redraw is queued on the UI
        ' dispatcher with BeginInvoke, so the listener's event can return before FillNewLines
        ' runs.
        Application.Current.Dispatcher.BeginInvoke(Sub()
            FillNewLines()
        End Sub)
    End Sub
    ''' <summary>
    ''' Each telephony listener event becomes one transcript line through WritePhoneEvent, for
    ''' example "Connecting to 555" for a Connect with that number.
    ''' </summary>
    Private Sub Listener_Connect(name As String, number As String) Handles Listener.Connect
        WritePhoneEvent($"Connecting to {number}")
    End Sub

    Private Sub Listener_Disconnect() Handles Listener.Disconnect
        WritePhoneEvent("Disconnected")
    End Sub

    Private Sub Listener_Offering(name As String, number As String) Handles Listener.Offering
        WritePhoneEvent($"Offering {number}")
    End Sub

    Private Sub Listener_Ringback(name As String, number As String) Handles Listener.Ringback
        WritePhoneEvent($"Ringback {number}")
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first because every later step touches named XAML elements. The
    ''' command binding fields are already set here, since VB runs field initializers just after
    ''' MyBase.New.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            InitializeComponent()
            Me.CannedResponsesSelect.Setup
            ' Binding to itself lets the XAML bind directly to this class's properties, such as
            ' LoadingVisibility and HeaderHeight.
            Me.DataContext = Me
            ' The standard ApplicationCommands are reused as chat actions: Open transfers, Close
            ' closes, Save uploads, SaveAs requests a file and CorrectionList requests a field.
            Me.CommandBindings.Add(TransferCmdBinding)
            Me.CommandBindings.Add(CloseCmdBinding)
            Me.CommandBindings.Add(UploadNewCmdBinding)
            Me.CommandBindings.Add(RequestFileCmdBinding)
            Me.CommandBindings.Add(RequestFieldCmdBinding)
            ' Every timer is created stopped and only started by other methods. Intervals run from
            ' 25 ms for auto text up to 2 s for the popup timer.
            TypingTimer = New DispatcherTimer()
            AddHandler TypingTimer.Tick, AddressOf TypingTimer_Tick
            TypingTimer.Interval = TimeSpan.FromMilliseconds(700)
            TypingTimer.Stop()
            FocusTimer = New DispatcherTimer
            AddHandler FocusTimer.Tick, AddressOf FocusTimer_Tick
            FocusTimer.Interval = TimeSpan.FromMilliseconds(150)
            FocusTimer.Stop()
            GravitarGotTimer = New DispatcherTimer
            AddHandler GravitarGotTimer.Tick, AddressOf GravitarGotTimer_Tick
            GravitarGotTimer.Interval = TimeSpan.FromMilliseconds(500)
            GravitarGotTimer.Stop()
            PopupOpenedTimer = New DispatcherTimer
            AddHandler PopupOpenedTimer.Tick, AddressOf PopupOpenTimer_Tick
            PopupOpenedTimer.Interval = TimeSpan.FromSeconds(2)
            PopupOpenedTimer.Stop()
            StartupTimer = New DispatcherTimer
            AddHandler StartupTimer.Tick, AddressOf StartUpTimer_Tick
            StartupTimer.Interval = TimeSpan.FromMilliseconds(150)
            StartupTimer.Stop()
            SendTimer = New DispatcherTimer
            AddHandler SendTimer.Tick, AddressOf SendTimer_Tick
            SendTimer.Interval = TimeSpan.FromMilliseconds(100)
            SendTimer.Stop()
            UploadTimer = New DispatcherTimer
            AddHandler UploadTimer.Tick, AddressOf UploadTimer_Tick
            UploadTimer.Interval = TimeSpan.FromMilliseconds(100)
            UploadTimer.Stop()
            AutoTextTimer = New DispatcherTimer
            AddHandler AutoTextTimer.Tick, AddressOf AutoTextTimer_Tick
            AutoTextTimer.Interval = TimeSpan.FromMilliseconds(25)
            AutoTextTimer.Stop()
            RefreshTimer = New DispatcherTimer
            AddHandler RefreshTimer.Tick, AddressOf RefreshTimer_Tick
            RefreshTimer.Interval = TimeSpan.FromMilliseconds(150)
            RefreshTimer.Stop()
            ' The previous chats list binds to its own view rather than to this control.
            ListPreviousChats.DataContext = ListViewPreviousChats
            txtChat.SpellCheck.IsEnabled = My.Settings.SpellCheckEnabled
            VisitorContactForm = new VisitorContactControl()
            Suggestions = new colSuggestionsView()
            ContentVisitorContact.Content = VisitorContactForm
            ContentCannedResponses.Content = CannedResponsesSelect
            ContentPreviousChat.Content = PreviousChatView
            ListBoxSuggestions.ItemsSource = Suggestions
            Me.FillEmoji
            ' The PDF transcript checkbox is only ever set to checked here, from the saved
            ' setting; otherwise it keeps its XAML default.
            If My.Settings.PDFTranscript Then
                Me.chkPDF.IsChecked = True   
            End If
        Catch ex As Exception
            ' Any failure during construction is reported and swallowed, so the control can exist
            ' only partly initialised.
            SystemError("ChatUserControl.New", "")
        End Try
    End Sub

#Region "Progress Bar"
    ''' <summary>
    ''' Startup work is deferred to StartupTimer ticks; StartUpTimerEnabled lets callers see whether
    ''' that work is still pending.
    ''' </summary>
    Public Sub Start()
        StartupTimer.Start()
    End Sub
    Public ReadOnly Property StartUpTimerEnabled As Boolean
        Get
            Return StartupTimer.IsEnabled
        End Get
    End Property
#End Region
#Region "Focus"
    ''' <summary>
    ''' Focus is set through FocusTimer 150 ms later rather than at once, and any exception from
    ''' starting the timer is ignored.
    ''' </summary>
    Public Sub SetFocus()
        Try
            FocusTimer.Start
        Catch
        End Try
    End Sub
#End Region
#Region "Typing Indicator"
    ''' <summary>
    ''' Holds working text for other members of the class; both start empty.
    ''' </summary>
    Private strUploadingFile As String = ""
    Private strAutoText As String = ""
#End Region
#Region "New Commands Bindings"
    Private TransferCmdBinding As New CommandBinding(ApplicationCommands.Open, AddressOf TransferCmdExecuted)
    Private CloseCmdBinding As New CommandBinding(ApplicationCommands.Close, AddressOf CloseCmdExecuted)
    Private UploadNewCmdBinding As New CommandBinding(ApplicationCommands.Save, AddressOf UploadNewCmdExecuted)
    Private RequestFileCmdBinding As New CommandBinding(ApplicationCommands.SaveAs, AddressOf RequestFileCmdExecuted)
    Private RequestFieldCmdBinding As New CommandBinding(ApplicationCommands.CorrectionList, AddressOf RequestFieldCmdExecuted)
#End Region
#Region "Context menu"
    ''' <summary>
    ''' Cleared after each send, so a key code collected while typing never carries over into the
    ''' next message.
    ''' </summary>
    Private strAltKeyCode As String = ""
#End Region
#Region "Telephony"
    Private Commander As New TelephonyProxy.Commander
    ''' <summary>
    ''' WithEvents so the Listener_* handlers above receive the telephony events.
    ''' </summary>
    Private WithEvents Listener As New TelephonyProxy.Listener
#End Region
#Region "Send"
    Private Sub SendCurrentText() 
        Try
            If ThisChattingVisitor Is Nothing Then 
                Exit Sub
            End If
            Dim strText As String = txtChat.Text.Trim
            ' If the box is empty but the watermark is showing, the watermark text is sent in its
            ' place. For example, an empty box under a visible watermark "Thanks for waiting"
            ' sends that phrase and hides the watermark.
            If strText.Length = 0 AndAlso lblWaterMark.Visibility = Visibility.Visible Then
                strText = lblWaterMark.Text
                HideWaterMark()
            End If
            If strText.Length = 0 Then
                Exit Sub
            End If
            ' The box is cleared only after SendThis returns, and focus goes back to it for the
            ' next message.
            SendThis(strText)
            txtChat.Text = ""
            txtChat.Focus()
            strAltKeyCode = ""
            SuggestionsOpen = False
            ClosePopups()
            ' Refreshes the main window's list that holds this chat: the operators list for
            ' operator chats, otherwise the chatting visitors list.
            If ThisChattingVisitor.IsOtherOperator Then
                ApplicationMainWindow.UpdateOperators()
            Else
                ApplicationMainWindow.UpdateChattingVisitors(ThisChattingVisitor)
            End If
        Catch ex As Exception
            SystemError("ChatUserControl.SendCurrentText", "")
        End Try
    End Sub
    Private Sub ClosePopups()
        ' On Error Resume Next lets a failure on one popup still close all the rest.
        On Error Resume Next
        If PopupEmoji.IsOpen Then
            PopupEmoji.IsOpen = False
        End If
        If PopupEmail.IsOpen Then
            PopupEmail.IsOpen = False
        End If
        If PopupFiles.IsOpen Then
            PopupFiles.IsOpen = False
        End If
        If PopupFields.IsOpen Then
            PopupFields.IsOpen = False
        End If
        If PopupCallback.IsOpen Then
            PopupCallback.IsOpen = False
        End If
        If PopupPayment.IsOpen Then
            PopupPayment.IsOpen = False
        End If
    End Sub
    ''' <summary>
    ''' Returns the uploaded document named in the last [...] tag of the text, or Nothing. Mid is
    ''' 1-based, so intPos + 2 starts just after the bracket. For "see [a.pdf]": LastIndexOf gives
    ''' 4, Mid(Text, 6) is "a.pdf]", IndexOf("]") is 5 and Mid(…, 1, 5) is "a.pdf". A bracket at
    ''' index 0 or an empty "[]" gives Nothing.
    ''' </summary>
    Private Function ExtractAttachment(Text As String) As clsUserUploadedFile
       Try
            Dim intPos As Integer = Text.LastIndexOf("[")
            If intPos > 0 Then
                Dim strFileName As String = Mid(Text, intPos + 2)
                Dim intEnd As Integer = strFileName.IndexOf("]")
                If intEnd > 0 Then
                    strFileName = Mid(strFileName, 1, intEnd)
                    Dim document = WhosOn.UserUploadedFiles.DocumentFromFileName(strFileName)
                    If document IsNot Nothing Then
                        Return document
                    End If
                End If
            End If
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends in a fixed order: a field request ends the send on its own, then any links, then the
    ''' plain message, then the attached file. The transcript is redrawn at the end. HasBeenRead is
    ''' reset before anything is sent.
    ''' </summary>
    Private Sub SendThis(Text As String)
        Try
            ThisChattingVisitor.Chat.HasBeenRead = False
            Dim strFileName As String = ""
            Dim strURL As String = ""
            If Text.IndexOf("<") <> -1 Then
                ' Every "<FieldName>" tag is removed, matched case-insensitively (count -1 means
                ' all). If nothing is left, the field's prompt becomes the message. For example,
                ' "<email>" alone sends the email field's prompt. No chat message is sent on this
                ' path.
                Dim callfield = FindInlineOnDemandField(Text)
                If callfield IsNot Nothing Then
                    Text = Replace(Text, "<" & callfield.FieldName & ">", "", 1, -1, CompareMethod.Text).Trim()
                    If Text.Length = 0 Then
                        Text = callfield.Prompt
                    End If
                    SendFieldRequest(callfield.FieldName, Text)
                    Exit Sub
                End If
            End If
            If Text.IndexOf("[") <> -1 Then
                Dim document = ExtractAttachment(Text)
                If document IsNot Nothing Then
                    strFileName = document.FileName
                    strURL = document.URL
                    ' The [FileName] tag is taken out of the text and the file is sent separately
                    ' after the message, so "[a.pdf]" alone sends only the file.
                    Text = Text.Replace("[" & strFileName & "]", "").Trim()
                End If
            End If
            ' Nothing is left to send: no text and no attachment.
            If Text.Length = 0 And strFileName.Length = 0 Then
                Exit Sub
            End If
            Dim StripLink As Boolean = False
            ' Links are pulled out only for visitor chats on servers other than the 19 server, and
            ' only when a "." appears after the first character.
            If ThisChattingVisitor.IsOtherOperator = False And WhosOnIs19Server = False AndAlso Text.IndexOf(".") > 0 Then
                Dim arrLinks = ExtractURLs(Text, True)
                If arrLinks.Count > 0 Then
                    ' When the whole message is one link, StripLink is True. The link is then sent
                    ' with the flag False and the plain message is skipped, so the text does not
                    ' go out twice.
                    If arrLinks.Count = 1 AndAlso arrLinks(0) = Text Then
                        StripLink = True
                    End If
                    For Each strLink As String In arrLinks
                        If Mid(strLink, 1, 4) = "www." Then
                            strLink = "http://" & strLink
                        End If
                        WhosOn.SendLink(ThisChattingVisitor, strLink, Not StripLink)
                    Next
                End If
            End If
            If StripLink = False And Text.Length > 0 Then
                ' A canned response that was inserted is counted only once: its send count and
                ' last-sent time are updated, then it is cleared. SentCountsChanged marks the
                ' collection as changed.
                If LastCannedResponse IsNot Nothing Then
                    If CannedResponses IsNot Nothing Then
                        CannedResponses.SentCountsChanged = True
                    End If
                    LastCannedResponse.SentCount += 1
                    LastCannedResponse.SentLast = Now
                    LastCannedResponse = Nothing
                End If
                WhosOn.SendChatMessage(ThisChattingVisitor, Text)
            End If
            If strFileName.Length > 0 Then
                SendFile(strFileName, strURL)
            End If
            Refresh
            ChatLines.CloseCopyPopups()
            FillNewLines
        Catch ex As Exception
            SystemError("ChatUserControl.SendThis", "")
        End Try
    End Sub
#End Region
#Region "Fill Chat"
    ''' <summary>
    ''' Rebuilds the panel for the current ThisChattingVisitor. With no chat, it hides the
    ''' visitor-only buttons, zeroes the sentiment score and exits. Otherwise it points the child
    ''' controls at the chat, reloads the lines, restores the draft text, then sets visibility,
    ''' files and dynamic fields.
    ''' </summary>
    Public Sub FillChat()
        Try
            If ChatLines Is Nothing Then
                Exit Sub
            End If
            If ThisChattingVisitor Is Nothing Then
                Try
                    TabContact.Visibility = Visibility.Collapsed
                    btnUpload.Visibility = Visibility.Collapsed
                    btnRequestFile.Visibility = Visibility.Collapsed
                    btnEmail.Visibility = Visibility.Collapsed
                    btnRequestField.Visibility = Visibility.Collapsed
                    CurrentSentimentScore = 0
                    Refresh
                Catch
                End Try
                Exit Sub
            End If
            SuggestionsOpen = False
            CannedResponsesSelect.ThisChattingVisitor = ThisChattingVisitor
            VisitDetailUpdatedOnce = False
            VisitorContactForm.ThisChattingVisitor = ThisChattingVisitor
            If ThisChattingVisitor.IsOtherOperator = False Then
                VisitorContactForm.Update()
                If blnSurveyFilled = False Then
                    FillSurvey()
                End If
                ThisChattingOperator = Nothing
            Else
                ' For operator chats, the other operator is looked up from the chat's connection.
                ' StatusButtonVisibility depends on this value.
                ThisChattingOperator = WhosOn.ConnectedUsers.ConnectedUserFromConnection(ThisChattingVisitor.Connection)
                If MyConnectedUser.Rights.CanOperatorChatStore Then
                    If SearchChat Is Nothing Then
                        SearchChat = new SearchInputControl()
                        ContentSearch.Content = SearchChat
                    End If
                End If
            End If
            CheckGravitarFile()
            ' Clear, Fill, ShowPreview, then ScrollToEnd, so the view opens on the newest lines.
            ChatLines.Clear
            ChatLines.Fill()
            ChatLines.ShowPreview()
            ChatLines.ScrollToEnd()
            FillInitialOperatorMessage()
            FillSetInitialVisibility()
            FillFiles()
            FillDynamicFields()
            If ThisChattingVisitor.IsOtherOperator = False Then
                CurrentSentimentScore = ThisChattingVisitor.Chat.SentimentScore
            Else
                CurrentSentimentScore = 0
            End If
            If ThisChattingVisitor.OperatorInLineChatActive Then
                FillInlineChat
            End If
            ' Previous chats are requested once per visitor; the PreviousChatsRequested flag stops
            ' repeat requests when the chat is shown again.
            If ThisChattingVisitor.IsOtherOperator = False AndAlso ThisChattingVisitor.PreviousChatsRequested = false Then
                WhosOn.GetPreviousChatsForVisitor(ThisChattingVisitor)
            End If
            FirePropertyChanged("LoadingVisibility")
            ' Setting FillComplete lets LoadingVisibility collapse on the following Refresh.
            FillComplete = True
            Me.Refresh
            ' Focus goes to the input box only for an active chat that has not been acquired.
            If ThisChattingVisitor.Chat.IsActive And ThisChattingVisitor.Chat.IsChatWasAquired = False Then
                FocusTimer.Start()
            End If
        Catch ex As Exception
            SystemError("ChatUserControl.FillChat", "")
        End Try
    End Sub
    Private Sub FillSetInitialVisibility()
        Try
            If ThisChattingVisitor.IsOtherOperator = False Then
                FillVisitDetail()
                TabContact.Visibility = Visibility.Visible
                If ThisChattingVisitor.Chat.IsMonitoredByMe = False Then
                    btnUpload.Visibility = Visibility.Visible
                    btnRequestFile.Visibility = Visibility.Visible
                Else
                    btnUpload.Visibility = Visibility.Collapsed
                    btnRequestFile.Visibility = Visibility.Collapsed
                End If
            Else
                TabContact.Visibility = Visibility.Collapsed
                If WhosOnIs18Server Then
                    btnUpload.Visibility = Visibility.Visible
                Else
                    btnUpload.Visibility = Visibility.Collapsed
                End If
                btnRequestFile.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            SystemError("ChatUserControl.FillSetInitialVisibility", "")
        End Try
    End Sub
    Private Sub FillInitialOperatorMessage()
        Try
            ' A fresh visitor chat, with no message sent and not monitored, gets the visitor's
            ' greeting.
            If ThisChattingVisitor.Chat.HasSentMessage = False And ThisChattingVisitor.Chat.IsMonitoredByMe = False And ThisChattingVisitor.IsOtherOperator = False Then
                If ThisChattingVisitor.Chat.HasSentMessage = False Then
                    Dim strTypedText As String = ThisChattingVisitor.Greeting
                    If String.IsNullOrEmpty(strTypedText) = False Then
                        ' A greeting wrapped in brackets is sent at once without them, and the box
                        ' is left empty. For example, "[Hello]" sends "Hello". Any other greeting
                        ' is placed in the box for the operator to edit.
                        If Mid(strTypedText, 1, 1) = "[" And Mid(strTypedText, strTypedText.Length, 1) = "]" Then
                            strTypedText = Mid(strTypedText, 2)
                            strTypedText = Mid(strTypedText, 1, strTypedText.Length - 1).Trim
                            SendThis(strTypedText)
                            strTypedText = ""
                        End If
                        txtChat.Text = strTypedText
                    End If
                    If txtChat.Text.Length > 0 Then
                        ' The caret goes to the end so typing continues after the greeting.
                        txtChat.CaretIndex = txtChat.Text.Length
                    End If
                Else
                    txtChat.Text = ThisChattingVisitor.Chat.CurrentOperatorTypedText
                    If ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection.Length > 0 Then
                        txtChat.SelectedText = ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection
                    End If
                    txtChat.CaretIndex = ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition
                End If
            Else
                Try
                    ' Otherwise the draft saved on the chat is restored: its text, selection and
                    ' caret, so switching chats keeps the operator's unsent text.
                    txtChat.Text = ThisChattingVisitor.Chat.CurrentOperatorTypedText
                    If ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection.Length > 0 Then
                        txtChat.SelectedText = ThisChattingVisitor.Chat.CurrentOperatorTypedTextSelection
                    End If
                    txtChat.CaretIndex = ThisChattingVisitor.Chat.CurrentOperatorTypedTextCaretPosition
                Catch
                End Try
            End If
            Try
                ' The email transcript fields are prefilled from my address and the visitor's
                ' contact email and transcript subject. Failures here are ignored.
                txtEmailFrom.Text = MyConnectedUser.MyEmailAddress
                txtEmailTo.Text = ThisChattingVisitor.ContactEmail
                txtSubject.Text = ThisChattingVisitor.TranscriptSubject
                If ThisChattingVisitor.IsOtherOperator = False Then
                    ' Removing the context menu takes away copy and paste from the box when the
                    ' user may not copy chat text or may send only canned text.
                    If MyConnectedUser.PreventChatTextCopy Or MyConnectedUser.ChatOnlyCanned Then
                        txtChat.ContextMenu = Nothing
                    End If
                End If
            Catch
            End Try
        Catch ex As Exception
            SystemError("ChatUserControl.FillInitialOperatorMessage", "")
        End Try
    End Sub
#End Region
#Region "Dynamic Fields"
    Private Sub FillDynamicFields()
        Try
            ' Tags and on-demand fields apply only to visitor chats on the 19 server that have a
            ' site.
            If ThisChattingVisitor.IsOtherOperator = False And WhosOnIs19Server Then
                If ThisChattingVisitor.Site IsNot Nothing Then
                    If ThisChattingVisitor.Chat.IsClosed = False Then
                        ' An open chat offers the site's tag list with multiple selection. A
                        ' closed chat shows its own tags read-only in single-selection mode.
                        ListTags.SelectionMode = Controls.SelectionMode.Multiple
                        ListTags.IsEnabled = True
                        ListTags.ItemsSource = ThisChattingVisitor.Site.ChatTags
                    Else
                        ListTags.SelectionMode = Controls.SelectionMode.Single
                        ListTags.IsEnabled = False
                        ListTags.ItemsSource = ThisChattingVisitor.Chat.Tags
                    End If
                    If ThisChattingVisitor.Site.ChatOnDemandFieldsEnabled Then
                        cmboDynamicFields.Items.Clear()
                        For intField As Integer = 0 To ThisChattingVisitor.Site.ChatOnDemandFields.Count - 1
                            Dim fld As clsChatSurveyField = ThisChattingVisitor.Site.ChatOnDemandFields(intField)
                            ' Each entry reads "Name (Type) - Prompt", listed in the site's order,
                            ' and the first entry is selected.
                            cmboDynamicFields.Items.Add(fld.FieldName & " (" & fld.FieldType & ") - " & fld.Prompt)
                        Next
                        cmboDynamicFields.SelectedIndex = 0
                    Else
                        If cmboDynamicFields.Items.Count > 0 Then
                            cmboDynamicFields.Items.Clear()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            SystemError("ChatUserControl.FillDynamicFields", "")
        End Try
    End Sub
#End Region
#Region "Clear Lines"
    Public Sub ClearLines()
        If ChatLines IsNot Nothing Then
            ChatLines.Clear()
        End If
    End Sub
    Public Sub ShowPreview()
        If ChatLines IsNot Nothing Then
            ChatLines.ShowPreview()
        End If
    End Sub
    Public ReadOnly Property LoadingVisibility As Visibility
        Get
            ' The loading indicator shows only while a fill is still running and the chat has more
            ' than 99 lines. For example, 100 lines show it until FillComplete is set.
            If ThisChattingVisitor IsNot Nothing AndAlso FillComplete = False AndAlso ThisChattingVisitor.Chat.ChatLines.Count > 99 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
#End Region
#Region "Load more"
    Public ReadOnly Property LoadMoreVisibility As Visibility
        Get
            ' Both load-more properties require the 19 server, an operator chat and the chat store
            ' right. The area hides when loading is not available; the button hides as well once
            ' all lines have loaded.
            If WhosOnIs19Server AndAlso ThisChattingVisitor IsNot Nothing AndAlso (ThisChattingVisitor.IsOtherOperator And MyConnectedUser.Rights.CanOperatorChatStore And ThisChattingVisitor.IsOtherOperatorLoadNotAvailable = False) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property LoadMoreButtonVisibility As Visibility
        Get
            If WhosOnIs19Server AndAlso ThisChattingVisitor IsNot Nothing AndAlso (ThisChattingVisitor.IsOtherOperator And MyConnectedUser.Rights.CanOperatorChatStore And ThisChattingVisitor.IsOtherOperatorLoadedAllLines = False) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    Public Sub FillPreviousOperatorLines()
        Try
            If ThisChattingVisitor Is Nothing Then
                Exit Sub
            End If
            ' After earlier lines are added, the fill is marked complete and the three dependent
            ' bindings are told to re-read.
            ChatLines.FillPreviousOperatorLines()
            FillComplete = True
            FirePropertyChanged("LoadingVisibility")
            FirePropertyChanged("LoadMoreVisibility")
            FirePropertyChanged("LoadMoreButtonVisibility")
        Catch
        End Try
    End Sub

#End Region
#Region "Status"
    Public ReadOnly Property StatusButtonVisibility As Visibility
        Get
            If ThisChattingOperator IsNot Nothing Then
                If ThisChattingOperator.Connection <> MyConnectedUser.MyConnection And (MyConnectedUser.Rights.Supervisor OrElse (MyConnectedUser.Rights.TeamLeader AndAlso ThisChattingOperator.UserGroup = MyConnectedUser.GroupName)) Then
                    Return Visibility.Visible
                End If
            End If
            Return Visibility.Collapsed
        End Get
    End Property
#End Region
#Region "Header"
    Public ReadOnly Property HeaderBackground As Media.SolidColorBrush
        Get
            If ThisChattingVisitor IsNot Nothing Then
                If ThisChattingVisitor.IsOtherOperator Then
                    Return MyTheme.OperatorChatHeaderBackground
                End If
                If ThisChattingVisitor.Chat.IsMonitoredByMe Then
                    Return MyTheme.ChatLineBackgroundWhispered
                End If
            End If
            Return MyTheme.ChatBackground
        End Get
    End Property
    Public ReadOnly Property Monitoring As Visibility
        Get
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Chat.IsMonitoredByMe Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property HeaderHeight As Integer
        Get
            ' Uses the same condition as Monitoring, so the header is 20 units taller (115 instead
            ' of 95) exactly when the monitoring element is visible.
            If ThisChattingVisitor IsNot Nothing AndAlso ThisChattingVisitor.Chat.IsMonitoredByMe Then
                Return 115
            Else
                Return 95
            End If
        End Get
    End Property
#End Region
End Class
