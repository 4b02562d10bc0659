' Turns clicks from chat user controls and events from the WhosOn client into selection changes,
' chat pane refreshes and popup notifications. Closing a chat always ends in CloseChatWindow.
' StartCloseChatWindow calls it at once, while StartSoftCloseChatWindow defers it to
' CloseChatWindowTimer, with CloseChatWindowFor carrying the target chat between them.
' SelectedChat, SelectedChatView, LastSelectedChat, LastSelectedOperatorChat and SelectedOperator
' are shared by these handlers. Server event handlers find the chat's control through
' FindChatViewControl, refresh the visitor list or the operator list depending on IsOtherOperator,
' and raise popups whose ActionID is prefixed "CHAT:", "MONITOR:" or "MISSED:".
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Animation
Imports C1.WPF
Imports GemBox.Document
Imports Markdig.Wpf
Imports Lorlaro.WhosOn.NewsView
Imports WhosOnClientCore

Partial Public Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged

#Region "UserControl Action Events"

    ''' <summary>
    ''' On success the chat is closed in transferred mode, so CloseChatWindow makes no end, leave or
    ''' soft-close call and skips the wrap-up stop. On failure the chat stays open and its control
    ''' re-reads its lines.
    ''' </summary>
    Public Sub TransferToSkillClicked(ThisChattingVisitor As clsChattingVisitor, ThisSkill As clsSkill)
        Try
            ' A Nothing skill throws here, and the exception is reported through SystemError like
            ' any other failure in this method.
            Dim Result As Boolean = WhosOn.TransferChatToSkill(ThisChattingVisitor, ThisSkill.ID)
            If Result Then
                My.Settings.ChatTransferSkillSelected = True
                StartCloseChatWindow(ThisChattingVisitor, True)
            Else
                Dim CV As ChatUserControl = FindChatViewControl(ThisChattingVisitor)
                If CV IsNot Nothing Then CV.FillNewLines()
            End If
        Catch ex As Exception
            SystemError("MainWindow.TransferToSkillClicked", "")
        End Try
    End Sub

    ''' <summary>
    ''' Keyword clicks only open canned responses when the chat they came from is the one shown in
    ''' the selected view. Clicks from any other chat are ignored.
    ''' </summary>
    Public Sub ChatKeywordClicked(ThisChattingVisitor As clsChattingVisitor)
        Try
            If ThisChattingVisitor IsNot Nothing AndAlso SelectedChatView IsNot Nothing Then
                If SelectedChatView.ThisChattingVisitor Is ThisChattingVisitor Then SelectedChatView.ShowCannedResponses(True)
            End If
        Catch ex As Exception
            SystemError("MainWindow.ChatKeywordClicked", "")
        End Try
    End Sub

    ''' <summary>
    ''' Whisper text goes into the selected view only when that view shows the same chat, compared
    ''' by reference. Otherwise nothing happens.
    ''' </summary>
    Public Sub ChatWhisperSend(ThisChattingVisitor As clsChattingVisitor, Text As String)
        Try
            If ThisChattingVisitor IsNot Nothing AndAlso SelectedChatView IsNot Nothing Then
                If SelectedChatView.ThisChattingVisitor Is ThisChattingVisitor Then SelectedChatView.SetText(Text, "", False)
            End If
        Catch ex As Exception
            SystemError("MainWindow.ChatWhisperSend", "")
        End Try
    End Sub

    ''' <summary>
    ''' The synthesizer is created on the first call and reused afterwards. SpeakAsync returns
    ''' without waiting for speech to finish, so the caller is not blocked. Any exception, from
    ''' creating the synthesizer or from speaking, is discarded without a SystemError report.
    ''' </summary>
    Public Sub SpeakText(Text As String)
        Try
            If Speech Is Nothing Then
                Speech = New System.Speech.Synthesis.SpeechSynthesizer()
                Speech.SetOutputToDefaultAudioDevice()
                ' Asks the synthesizer to pick an installed voice matching the female hint, and
                ' keeps that choice for every later call.
                Speech.SelectVoiceByHints(System.Speech.Synthesis.VoiceGender.Female)
            End If
            Speech.SpeakAsync(Text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The response's Attachments value is a hashed file name. It is resolved to the display file
    ''' name through the uploaded files list, and an empty name is passed when there are no
    ''' attachments or the hash matches no file. Append is passed through unchanged.
    ''' </summary>
    Public Sub CannedResponseClicked(ThisResponse As clsCannedResponse, Optional Append As Boolean = False)
        Try
            If SelectedChatView IsNot Nothing Then
                Dim AttachmentName As String = ""
                If ThisResponse.Attachments.Length > 0 Then
                    Dim Doc As clsUserUploadedFile = WhosOn.UserUploadedFiles.DocumentFromHashedFileName(ThisResponse.Attachments)
                    If Doc IsNot Nothing Then
                        AttachmentName = Doc.FileName
                    Else
                        AttachmentName = ""
                    End If
                End If
                SelectedChatView.SetCannedText(ThisResponse, AttachmentName, Append)
            End If
        Catch ex As Exception
            SystemError("MainWindow.CannedResponseClicked", "")
        End Try
    End Sub

    Public Sub SiteClicked(SiteKey As String)
        Try
            ' An unknown key leaves SelectedSite as Nothing and returns before any pane changes.
            SelectedSite = WhosOn.Sites(SiteKey)
            If SelectedSite Is Nothing Then Exit Sub
            ShowSitePane()
            UpdateSites()
            HideGridPopupList()
            ' The tab switch is deferred to TabChangerTimer and only started when the Sites tab is
            ' not already current, so repeated clicks on sites while on that tab don't restart it.
            If CurrentTab <> "TabSites" Then
                CurrentTab = "TabSites"
                TabChangerTimer.Start()
            End If
        Catch ex As Exception
            SystemError("MainWindow.SiteClicked", "")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is sent when the chat has no visit detail.
    ''' </summary>
    Public Sub VisitorContactClicked(ThisChattingVisitor As clsChattingVisitor)
        Try
            If ThisChattingVisitor.Chat.ChatVisitDetail IsNot Nothing Then
                ' An empty SiteKey is filled from the visitor's site before the refresh and the
                ' send. Sent contact details therefore carry a site key whenever the visitor has a
                ' site.
                If ThisChattingVisitor.Chat.ChatVisitDetail.SiteKey.Length = 0 Then
                    If ThisChattingVisitor.Site IsNot Nothing Then
                        ThisChattingVisitor.Chat.ChatVisitDetail.SiteKey = ThisChattingVisitor.Site.SiteKey
                    End If
                End If
                If SelectedChatView IsNot Nothing Then
                    If SelectedChatView.ThisChattingVisitor Is ThisChattingVisitor Then
                        ' Only the view showing this very chat is refreshed, so it displays the
                        ' filled-in detail.
                        SelectedChatView.Refresh()
                    End If
                End If
                WhosOn.SendVisitorContact(ThisChattingVisitor.Chat.ChatVisitDetail)
            End If
        Catch ex As Exception
            SystemError("MainWindow.VisitorContactClicked", "")
        End Try
    End Sub

    Public Sub VisitorInviteClicked(ThisVisitor As clsVisitor, InviteNumber As Integer)
        ' This call has no Try block, so exceptions from SendInvite reach the caller.
        WhosOn.SendInvite(ThisVisitor, InviteNumber)
    End Sub

#End Region

#Region "Close Chat Window"

    ''' <summary>
    ''' The timer is stopped first, so each Start yields exactly one close. A transferred chat has
    ''' its flag cleared and closes as a transfer. Another operator's chat closes with LeaveChat
    ''' set. Everything else uses the default close, which ends the chat or soft-closes it when
    ''' IsSoftClosed is set.
    ''' </summary>
    Private Sub CloseChatWindowTimer_Tick(sender As Object, e As EventArgs) Handles CloseChatWindowTimer.Tick
        Try
            CloseChatWindowTimer.Stop()
            If CloseChatWindowFor IsNot Nothing Then
                If CloseChatWindowFor.IsTransferred Then
                    CloseChatWindowFor.IsTransferred = False
                    CloseChatWindow(CloseChatWindowFor, False, True)
                ElseIf CloseChatWindowFor.IsOtherOperator Then
                    CloseChatWindow(CloseChatWindowFor, True)
                Else
                    CloseChatWindow(CloseChatWindowFor)
                End If
            Else
                ' Even without a target, CloseChatWindow still runs, so SelectedChat is cleared,
                ' the pane is closed and the visitor list is refreshed.
                CloseChatWindow(Nothing)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Closes immediately rather than through the timer. It still records CloseChatWindowFor and
    ''' stores Transferred on the chat, so a later timer tick would take the transfer branch and
    ''' clear the flag.
    ''' </summary>
    Public Sub StartCloseChatWindow(ThisChattingVisitor As clsChattingVisitor, Optional Transferred As Boolean = False)
        Try
            If ThisChattingVisitor IsNot Nothing Then
                ThisChattingVisitor.IsTransferred = Transferred
            End If
            CloseChatWindowFor = ThisChattingVisitor
            CloseChatWindow(ThisChattingVisitor, False, Transferred)
        Catch ex As Exception
            SystemError("MainWindowStartCloseChatWindow", "")
        End Try
    End Sub

    ''' <summary>
    ''' Marks the chat soft-closed, so the deferred CloseChatWindow calls SoftCloseChat instead of
    ''' EndChat. The close itself happens on the next CloseChatWindowTimer tick.
    ''' </summary>
    Public Sub StartSoftCloseChatWindow(ThisChattingVisitor As clsChattingVisitor)
        Try
            CloseChatWindowFor = ThisChattingVisitor
            CloseChatWindowFor.IsSoftClosed = True
            CloseChatWindowTimer.Start()
        Catch ex As Exception
            SystemError("MainWindowStartSoftCloseChatWindow", "")
        End Try
    End Sub

    ''' <summary>
    ''' Tells the server the chat is over when needed, then either keeps the pane open for wrap-up
    ''' or moves the selection to another chat. If no other chat qualifies, it clears the selection
    ''' and the pane. The transfer popup and video are stopped on whatever chat view is selected,
    ''' whether or not it shows this chat.
    ''' </summary>
    Private Sub CloseChatWindow(ThisChattingVisitor As clsChattingVisitor, Optional LeaveChat As Boolean = False, Optional Transferred As Boolean = False)
        Try
            ' Stays False when no chat is given, so the final refresh targets the visitor list
            ' rather than the operator list.
            Dim IsOtherOperator As Boolean
            If ThisChattingVisitor IsNot Nothing Then
                IsOtherOperator = ThisChattingVisitor.IsOtherOperator
                If SelectedChatView IsNot Nothing Then
                    SelectedChatView.GridPopupTransfer.Visibility = Visibility.Collapsed
                    SelectedChatView.StopVideoChat()
                End If
                If IsOtherOperator Then
                    ' Clears the last-selected reference of the matching kind only when it points
                    ' at this chat. This keeps a closed chat from being remembered as the one to
                    ' return to.
                    If LastSelectedOperatorChat IsNot Nothing AndAlso ThisChattingVisitor Is LastSelectedOperatorChat Then
                        LastSelectedOperatorChat = Nothing
                    End If
                Else
                    If LastSelectedChat IsNot Nothing AndAlso ThisChattingVisitor Is LastSelectedChat Then
                        LastSelectedChat = Nothing
                    End If
                End If
                ' No server call is made for a chat that is already closed, one being transferred,
                ' or one acquired by another operator. For example, Transferred = True skips all
                ' three calls below.
                If Not ThisChattingVisitor.Chat.IsClosed AndAlso (Not Transferred And Not ThisChattingVisitor.Chat.IsChatWasAquired) Then
                    If ThisChattingVisitor.IsSoftClosed Then
                        WhosOn.SoftCloseChat(ThisChattingVisitor)
                    ElseIf Not LeaveChat Then
                        WhosOn.EndChat(ThisChattingVisitor)
                    Else
                        WhosOn.LeaveChat(ThisChattingVisitor)
                    End If
                End If
                ' When wrap-up is enabled but not done, the method stops after refreshing the
                ' list. The pane and SelectedChat stay as they are so the wrap-up can be
                ' completed. Transfers never wait for wrap-up.
                If Not Transferred AndAlso ThisChattingVisitor.Chat.WrapUp.Enabled AndAlso Not ThisChattingVisitor.Chat.WrapUp.Done Then
                    UpdateChattingVisitors(Nothing)
                    Exit Sub
                End If
                If SelectedChatView IsNot Nothing Then
                    SelectedChatView.ThisChattingVisitor = Nothing
                    CloseChatControls()
                End If
                ' The search for a replacement compares against SelectedChat's ChatUID, which need
                ' not be the chat just closed.
                If SelectedChat IsNot Nothing Then
                    If Not IsOtherOperator Then
                        ' Picks the first active own chat, in dictionary enumeration order, that
                        ' is talking to me or monitored by me and is not the current selection.
                        ' The first match wins, and the method returns right after showing it.
                        For Each KV As KeyValuePair(Of String, clsChattingVisitor) In WhosOn.ChattingVisitors.Dictionary
                            Dim CV As clsChattingVisitor = KV.Value
                            ' The non-short-circuit And evaluates Chat.IsActive for every entry,
                            ' so each entry's Chat must be non-null here.
                            If Not CV.IsOtherOperator And CV.Chat.IsActive Then
                                If CV.ChatUID <> SelectedChat.ChatUID Then
                                    If CV.TalkingToMe Or CV.Chat.IsMonitoredByMe Then
                                        SelectedChat = CV
                                        UpdateChattingVisitors(Nothing)
                                        ShowChatPane(False)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' For operator chats, any other operator chat qualifies, with no activity
                        ' check. SelectedOperator is then resolved from that chat's connection so
                        ' the operator list follows the new selection.
                        For Each KV As KeyValuePair(Of String, clsChattingVisitor) In WhosOn.ChattingVisitors.Dictionary
                            Dim CV As clsChattingVisitor = KV.Value
                            If CV.IsOtherOperator Then
                                If CV.ChatUID <> SelectedChat.ChatUID Then
                                    SelectedChat = CV
                                    SelectedOperator = WhosOn.ConnectedUsers.ConnectedUserFromConnection(SelectedChat.Connection)
                                    UpdateOperators()
                                    ShowChatPane(False)
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' Reached when no chat was given, nothing was selected, or no replacement chat
            ' qualified.
            SelectedChat = Nothing
            CloseChatPane()
            If Not IsOtherOperator Then
                UpdateChattingVisitors(Nothing)
            Else
                SelectedOperator = Nothing
                UpdateOperators()
            End If
        Catch ex As Exception
            SystemError("MainWindow.CloseChatWindow", "")
        End Try
    End Sub

#End Region

#Region "Server Events"

    ''' <summary>
    ''' Maps each popup type to a heading and an ActionID. VisitorNotPicked is dropped. Alerts,
    ''' missed chats and timeouts go to their own builders. Only monitor and transfer requests get
    ''' an ActionID here. Types not listed reach ShowNotification with an empty heading and
    ''' ActionID.
    ''' </summary>
    Private Sub WhosOn_Notification(sender As Object, e As clsEventNotification) Handles WhosOn.Notification
        Try
            Dim Heading As String = ""
            Dim ActionID As String = ""
            Select Case e.PopupType
                Case clsEventNotification.ePopupType.VisitorNotPicked
                    Exit Sub
                Case clsEventNotification.ePopupType.MonitorRequest
                    Heading = TextString("txtPopupMonitorRequest", "Monitor Chat Request", "", "", "")
                    ActionID = "MONITOR:" & e.Link
                Case clsEventNotification.ePopupType.ChatRequest
                    Heading = TextString("txtPopupChatRequest", "Chat Request", "", "", "")
                Case clsEventNotification.ePopupType.Prospect
                    Heading = TextString("txtPopupProspect", "Prospect Detected", "", "", "")
                Case clsEventNotification.ePopupType.AlertMessage
                    ShowAlertNotification(e)
                    Exit Sub
                Case clsEventNotification.ePopupType.TransferRequest
                    Heading = TextString("txtPopupTransferRequest", "Transfer Chat Request", "", "", "")
                    ActionID = "CHAT:" & e.Link
                Case clsEventNotification.ePopupType.LiveMessage
                    Heading = TextString("txtPopupMessageLeft", "Visitor Has Left A Message", "", "", "")
                Case clsEventNotification.ePopupType.MissedChat
                    ShowMissedChatNotification(e)
                    Exit Sub
                Case clsEventNotification.ePopupType.TimeoutMessage
                    ' Timeout messages share the missed chat builder, which switches to the
                    ' call-back heading and text key when it sees this type.
                    ShowMissedChatNotification(e)
                    Exit Sub
            End Select
            ShowNotification(Heading, e.Text, ActionID, e.PopupType)
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_Notification", "")
        End Try
    End Sub

    ''' <summary>
    ''' The ActionID is built from the visitor's connection number. A manual request is suppressed
    ''' entirely when my connected user auto-accepts chats. An auto-accept request is still
    ''' announced and gets an extra sentence.
    ''' </summary>
    Private Sub WhosOn_ChatRequest(sender As Object, e As clsEventChatRequest) Handles WhosOn.ChatRequest
        Try
            Const PopupType As clsEventNotification.ePopupType = clsEventNotification.ePopupType.ChatRequest
            Dim Heading As String, Msg As String
            Dim ActionID As String = "CHAT:" & e.Connection.ToString()
            If Not e.IsTransfer Then
                If e.IsAutoAccept Then
                    Heading = TextString("txtPopupChatRequest", "Auto Accept Chat", "", "", "")
                Else
                    If MyConnectedUser.AutoAcceptChats Then Exit Sub
                    Heading = TextString("txtPopupChatRequest", "Chat Request", "", "", "")
                End If
                ' Site and department combine as "Shop (Sales)", or just "Shop" when the
                ' department is empty. IIf returns an Object, so ToString is needed before
                ' concatenation.
                Msg = TextString("txtPopupChatMessage", "Visitor %VALUE% On %VALUE2% Wants To Chat", e.VisitorName, e.FromSite.SiteName & IIf(e.Department.Length > 0, " (" & e.Department & ")", "").ToString, "")
                If e.IsAutoAccept Then Msg &= " " & TextString("txtPopupChatMessageAutoAccept", "This chat will be auto accepted.", "", "", "")
            Else
                ' Transfers use the server's transfer message instead of the visitor and site
                ' text.
                Heading = TextString("txtPopupTransferRequest", "Transfer Chat Request", "", "", "")
                Msg = e.TransferMessage
            End If
            ShowNotification(Heading, Msg, ActionID, PopupType)
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatRequest", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reformats an alert whose text starts with a bracketed title. For example, "[Alert: VIP] On
    ''' page" gives TitlePos 11 from the zero-based IndexOf. Mid(Msg, 2, 11) yields "Alert: VIP]",
    ''' and dropping the last character gives "Alert: VIP". Mid(Msg, 14) yields "On page". The
    ''' result is "(VIP) On page". Text with no "]" after its first character is shown unchanged,
    ''' and any failure is swallowed.
    ''' </summary>
    Private Sub ShowAlertNotification(Popup As clsEventNotification)
        Try
            Dim Heading As String = TextString("txtNewVisitor", "New Visitor", "", "", "")
            Dim Msg As String = Popup.Text
            Dim Title As String = ""
            Dim TitlePos As Integer = Msg.IndexOf("]")
            If TitlePos > 0 Then
                Title = Mid(Msg, 2, TitlePos).Trim
                Title = Mid(Title, 1, Title.Length - 1).Trim
                Msg = Mid(Msg, TitlePos + 3).Trim
                Title = Title.Replace("Alert: ", "(") & ")"
                Msg = Title & " " & Msg
            End If
            ShowNotification(Heading, Msg, "", Popup.PopupType)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' With a link, the missed chat is looked up by ChatUID, and the popup is dropped if it isn't
    ''' found. Without a link, a generic popup uses the raw text and an ActionID of "MISSED:" with
    ''' no ChatUID.
    ''' </summary>
    Private Sub ShowMissedChatNotification(Popup As clsEventNotification)
        Try
            Dim MC As clsChatMissed
            Dim Heading As String, Text As String, ActionID As String = ""
            If Popup.Link.Length > 0 Then
                MC = WhosOn.MissedChats.MissedChatFromChatUID(Popup.Link)
                If MC Is Nothing Then Exit Sub
                Heading = TextString("txtPopupMissedChat", "Missed Chat", "", "", "")
                ActionID = "MISSED:" & Popup.Link
                Dim Key As String = "txtPopupMissedChatMessage"
                If Popup.PopupType = clsEventNotification.ePopupType.TimeoutMessage Then
                    Key = "txtPopupMissedCallBackMessage"
                    Heading = TextString("txtCallBack", "Call Back", "", "", "")
                End If
                Text = TextString(Key, "Missed chat with %VALUE% On %VALUE2%", MC.VisitorName, MC.Site.SiteName & IIf(MC.Department.Length > 0, " (" & MC.Department & ")", "").ToString, "")
                ' The message digest, when present, goes on its own line below the summary.
                If MC.MessageDigest.Length > 0 Then Text &= vbCrLf & MC.MessageDigest
            Else
                Heading = TextString("lblTabMissedChats", "Missed Chats", "", "", "")
                Text = Popup.Text
                ActionID = "MISSED:"
            End If
            ShowNotification(Heading, Text, ActionID, Popup.PopupType)
        Catch ex As Exception
            SystemError("MainWindow.ShowMissedChatNotification", "")
        End Try
    End Sub

    ''' <summary>
    ''' No popup is shown once the chat has a talking-to connection. Minute False uses the
    ''' Notified30 flag and Minute True uses Notified60. Each flag is set before its popup, so each
    ''' level fires at most once per chat.
    ''' </summary>
    Public Sub ShowWaitingNotification(ThisChattingVisitor As clsChattingVisitor, Optional Minute As Boolean = False)
        Dim Msg As String
        Try
            If ThisChattingVisitor Is Nothing Then Exit Sub
            If ThisChattingVisitor.TalkingToConnection > 0 Then Exit Sub
            If Not Minute And ThisChattingVisitor.Notified30 Then Exit Sub
            If Minute And ThisChattingVisitor.Notified60 Then Exit Sub
            Dim Heading As String = TextString("txtPopupChatRequestWaiting", "WhosOn Chat Request Waiting", "", "", "")
            Msg = TextString("txtPopupChatWaiting", "Visitor %VALUE% On %VALUE2% Has Waited More Than %VALUE3%", ThisChattingVisitor.VisitorName, ThisChattingVisitor.SiteName, ThisChattingVisitor.WaitedFor)
            Dim ActionID As String = "CHAT:" & ThisChattingVisitor.Connection.ToString()
            If Not Minute Then
                ThisChattingVisitor.Notified30 = True
                ShowNotification(Heading, Msg, ActionID, clsEventNotification.ePopupType.WaitChat30)
            Else
                ThisChattingVisitor.Notified60 = True
                ShowNotification(Heading, Msg, ActionID, clsEventNotification.ePopupType.WaitChat60)
            End If
        Catch ex As Exception
            SystemError("MainWindow.ShowWaitingNotification", "")
        End Try
    End Sub

    ''' <summary>
    ''' An accepted chat takes over the pane only when nothing is selected or it is already the
    ''' selection. Otherwise the current chat stays in front, and only the canned response state is
    ''' set on the new one.
    ''' </summary>
    Private Sub WhosOn_ChatAccepted(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatAccepted
        Try
            If SelectedChat Is Nothing Or SelectedChat Is e Then
                UpdateChattingVisitors(Nothing)
                SelectedChat = e
                SelectedChat.CannedResponsesOpen = CannedResponsesAlwaysOpen
                ShowChatPane(True)
            Else
                e.CannedResponsesOpen = CannedResponsesAlwaysOpen
            End If
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatAccepted", "")
        End Try
    End Sub

    Private Sub WhosOn_ChatMonitorAccepted(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatMonitorAccepted
        ' On Error Resume Next skips any failing statement and carries on, so the pane may still
        ' be shown after a failed list update. Nothing is reported through SystemError.
        On Error Resume Next
        UpdateChattingVisitors(e)
        SelectedChat = e
        ShowChatPane(True)
    End Sub

    ''' <summary>
    ''' Refreshes the operator list for another operator's chat and the visitor list otherwise, then
    ''' re-reads lines into the chat's control if one exists.
    ''' </summary>
    Private Sub WhosOn_ChatUpdated(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatUpdated
        Try
            If Not e.IsOtherOperator Then
                UpdateChattingVisitors(e)
            Else
                UpdateOperators()
            End If
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If CV IsNot Nothing Then CV.FillNewLines()
        Catch ex As Exception
            SystemError("Mainwindow.WhosOn_ChatUpdated", "")
        End Try
    End Sub

    ''' <summary>
    ''' The argument is a ChatUID. Only the first control showing that chat is refreshed. The
    ''' selected site's previous chat entry and the selected missed chat are refreshed too when they
    ''' match the same ChatUID.
    ''' </summary>
    Private Sub WhosOn_ChatUIDUpdated(sender As Object, e As String) Handles WhosOn.ChatUIDUpdated
        Try
            For Each CV As ChatUserControl In ChatControlsList
                If CV.ThisChattingVisitor.ChatUID = e Then
                    CV.FillNewLines()
                    Exit For
                End If
            Next
            If SelectedSite IsNot Nothing Then
                Dim PC As clsPreviousChat = SelectedSite.PreviousChats.Item(e)
                If PC IsNot Nothing Then SiteView.UpdatePreviousChatLines(PC)
            End If
            If MissedChatsListView IsNot Nothing AndAlso MissedChatsListView.SelectedMissedChat IsNot Nothing Then
                If MissedChatsListView.SelectedMissedChat.ChatUID = e Then MissedChatsListView.FillNewLines(e)
            End If
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatUIDUpdated", "")
        End Try
    End Sub

    Private Sub WhosOn_ChatUIDDeleted(sender As Object, e As String) Handles WhosOn.ChatUIDDeleted
        Try
            ' Each view that may list the deleted ChatUID is told to drop it. The property change
            ' notifications let bindings re-evaluate the missed chats tab and its badge after the
            ' removal.
            If SelectedSite IsNot Nothing Then SiteView.UpdateChatDeleted(e)
            If MissedChatsListView IsNot Nothing Then
                MissedChatsListView.UpdateDeletedChat(e)
                FirePropertyChanged("TabMissedChatsVisibility")
                FirePropertyChanged("MissedChatsCircleVisibility")
                FirePropertyChanged("MissedChatsCircleFill")
            End If
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatUIDDeleted", "")
        End Try
    End Sub

    Private Sub WhosOn_ChattingVisitorListeningUpdated(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChattingVisitorListeningUpdated
        ' This call has no Try block, so exceptions from the supervisor view reach the event
        ' source.
        SupervisorView.UpdateSingleChattingVisitor(e)
    End Sub

    Private Sub WhosOn_ChatUploadComplete(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatUploadComplete
        Try
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If CV IsNot Nothing Then CV.UploadComplete()
            ' Runs whether or not a control exists for the chat, so the uploaded files list
            ' refreshes either way.
            UploadedFilesChanged()
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatUploadComplete", "")
        End Try
    End Sub

    Private Sub WhosOn_ChatSurveyUpdated(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatSurveyUpdated
        Try
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If CV IsNot Nothing Then CV.FillSurvey()
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatSurveyUpdated", "")
        End Try
    End Sub

    Private Sub WhosOn_ChatVisitDetailUpdated(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatVisitDetailUpdated
        Try
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If CV IsNot Nothing Then CV.FillVisitDetail()
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatVisitDetailUpdated", "")
        End Try
    End Sub

    ''' <summary>
    ''' Earlier operator lines are only filled for another operator's chat that has a control whose
    ''' start-up timer is not running. Otherwise this event does nothing.
    ''' </summary>
    Private Sub WhosOn_ChatOperatorPreviousLinesReceived(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatOperatorPreviousLinesReceived
        Try
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If CV Is Nothing Then Exit Sub
            If Not e.IsOtherOperator Then Exit Sub
            If Not CV.StartUpTimerEnabled Then CV.FillPreviousOperatorLines()
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatOperatorPreviousLinesReceived", "")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes lists and controls for a new line, then decides whether to show a popup. ItsMe
    ''' becomes True when the line is already visible, either in an inline operator chat control or
    ''' as the selected chat. A popup appears when the window is minimized or hidden or the line
    ''' isn't visible, notifications are on, and fewer than NotificationsMax are open.
    ''' </summary>
    Private Sub WhosOn_ChatLineReceived(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatLineReceived
        Try
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If Not e.IsOtherOperator Then
                UpdateChattingVisitors(e)
            Else
                UpdateOperators()
            End If
            Dim ItsMe As Boolean

            ' Is The Operator Chats Control Visible
            If e.IsOtherOperator Then
                Dim CCL As ChatUserControl = FindInLineChatWithOperator(e)
                If CCL IsNot Nothing Then
                    CCL.FillInlineChat()
                    ItsMe = True
                End If
            End If

            ' If There Is A Chat Control
            If CV IsNot Nothing Then
                ' The survey is only refilled when the line arrived with a changed pre-chat
                ' survey.
                If e.Chat.PreChatSurvey.Changed = True Then
                    CV.FillSurvey()
                End If
                CV.FillNewLines()
                CV.FillAutoTextThreadStart()
            End If

            ' Is This The SelectedChat. If So No Need For Notifications
            If SelectedChat Is e Then
                ItsMe = True
            End If
            ' Chats monitored by me never raise popups, although their controls above were already
            ' refreshed.
            If e.Chat IsNot Nothing AndAlso e.Chat.IsMonitoredByMe Then Exit Sub
            ' Open Popup Notification For This Line
            If ((WindowState = WindowState.Minimized) Or (Visibility = Visibility.Hidden) Or Not ItsMe) _
        AndAlso ShowNotifications _
        AndAlso NotificationsActive < NotificationsMax _
         Then
                Dim Popup As New Notification(Me, WindowPosition)

                ' Get Message
                Dim CL As clsChatLine = e.LastChatLine
                Dim Msg As String = ""
                Dim Whispered As Boolean
                ' Without a last line, the stored last message is used and Whispered stays False.
                ' This guarantees CL is non-null whenever the whisper branch reads
                ' CL.OperatorName.
                If CL IsNot Nothing Then
                    Whispered = CL.Whispered
                    Msg = CL.Text
                Else
                    Msg = e.LastMessage
                End If

                ' Because ShowActivated is False, the popup window is not activated when shown, so
                ' it doesn't take focus from the main window.
                Popup.ShowActivated = False
                Popup.Owner = Me
                If Not Whispered Then
                    If Not e.IsOtherOperator Then
                        Popup.Heading = TextString("txtPopupChatWith", "Chat With %VALUE%", e.VisitorName, "", "")
                    Else
                        Popup.Heading = TextString("txtPopupTeamChatWith", "Team Chat With %VALUE%", e.VisitorName, "", "")
                    End If
                    Popup.PopupType = clsEventNotification.ePopupType.ChatRequest
                Else
                    Popup.Heading = CL.OperatorName & " " & DefaultTextStrings.Whispers & ":"
                    Popup.PopupType = clsEventNotification.ePopupType.WhisperedMessage
                    Popup.Whisper = True
                End If
                Popup.Message = Msg
                ' The ActionID is left unset once the visitor has finished the chat.
                If Not e.Chat.IsFinishedByVisitor Then Popup.ActionID = "CHAT:" & e.ChatUID
                Popup.NewChatLine = True
                Popup.Show()
            End If
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatLineReceived", "")
        End Try

    End Sub

    ''' <summary>
    ''' Only refreshes the preview in the chat's control, and does nothing when no control shows
    ''' this chat.
    ''' </summary>
    Private Sub WhosOn_ChatPreviewUpdated(sender As Object, e As clsChattingVisitor) Handles WhosOn.ChatPreviewUpdated
        Try
            Dim CV As ChatUserControl = FindChatViewControl(e)
            If CV IsNot Nothing Then CV.ShowPreview()
        Catch ex As Exception
            SystemError("MainWindow.WhosOn_ChatPreviewUpdated", "")
        End Try
    End Sub

#End Region

End Class
