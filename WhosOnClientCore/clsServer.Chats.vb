' clsServer's visitors and live chats: visitor lists and detail, chat requests, taking and monitoring chats, lines, typing and read state, fields and files, transfers, closing, missed chats, chats between operators (wire names at the top of clsServer.vb).
Imports System.Globalization
Imports System.IO

Partial Public Class clsServer

    Public Event Notification(sender As Object, e As clsEventNotification)
    Public Event ChatRequest(sender As Object, e As clsEventChatRequest)
    Public Event ChatAccepted(sender As Object, e As clsChattingVisitor)
    Public Event ChatMonitorAccepted(sender As Object, e As clsChattingVisitor)
    Public Event ChatUpdated(sender As Object, e As clsChattingVisitor)
    Public Event ChatLineReceived(sender As Object, e As clsChattingVisitor)
    Public Event ChatPreviewUpdated(sender As Object, e As clsChattingVisitor)
    Public Event ChatTypingStatusChanged(sender As Object, e As clsChattingVisitor)
    Public Event ChatSurveyUpdated(sender As Object, e As clsChattingVisitor)
    Public Event ChatVisitDetailUpdated(sender As Object, e As clsChattingVisitor)
    Public Event ChatUploadComplete(sender As Object, e As clsChattingVisitor)
    Public Event ChatOperatorPreviousLinesReceived(sender As Object, e As clsChattingVisitor)
    Public Event ChattingVisitorListeningUpdated(sender As Object, e As clsChattingVisitor)
    Public Event ChattingVisitorUpdated(sender As Object, e As clsChattingVisitor)
    ''' <summary>e = the connection of the chat's visitor (or other operator).</summary>
    Public Event ChattingVisitorRemoved(sender As Object, e As Integer)
    Public Event ChattingVisitorsUpdated(sender As Object, e As EventArgs)
    ''' <summary>e = the ChatUID whose lines changed in place (IsUpdated).</summary>
    Public Event ChatUIDUpdated(sender As Object, e As String)
    ''' <summary>The other side has read the chat (Chat.HasBeenRead); chatId = its key.</summary>
    Public Event ReadRecieved(sender As Object, chatId As String)
    Public Event MissedChatsUpdated(sender As Object, e As EventArgs)
    Public Event MissedChatUpdated(sender As Object, e As clsChatMissed)
    Public Event MissedChatRemoved(sender As Object, e As String)
    Public Event VisitorUpdated(sender As Object, e As clsVisitor)
    Public Event VisitorBatchUpdated(sender As Object, e As List(Of clsVisitor))
    Public Event VisitorDetailUpdated(sender As Object, e As clsVisitor)
    Public Event VisitorRemoved(sender As Object, e As clsVisitorRemovedInfo)
    Public Event VisitorBatchRemoved(sender As Object, e As List(Of clsVisitorRemovedInfo))

    ''' <summary>Base address of the CRM pages; chats and missed chats of sites with CRM enabled get their CRMURL on it.</summary>
    Public Property CRMEndpoint As String = ""

    ' Every chat of the session by key, open or closed, so that each message finds the one instance (core.md §5.3).
    Private ReadOnly AllChats As New Dictionary(Of String, clsChattingVisitor)
    ' Chats the visitor (or other operator) wrote in since the operator last read them: SendRead sends only for these.
    Private ReadOnly UnreadChats As New HashSet(Of clsChat)

    Private Sub RegisterChatHandlers()
        PushHandlers("Visitors") = AddressOf OnVisitors
        PushHandlers("Visitor") = Sub(X)
                                      Dim V As clsVisitor = UpdateVisitor(X.XML)
                                      If V IsNot Nothing Then RaiseEvent VisitorUpdated(Me, V)
                                  End Sub
        PushHandlers("VisitorLeft") = Sub(X)
                                          Dim Gone As clsVisitorRemovedInfo = RemoveVisitor(X.XML)
                                          If Gone IsNot Nothing Then RaiseEvent VisitorRemoved(Me, Gone)
                                      End Sub
        PushHandlers("VisitorsLeft") = Sub(X) RaiseEvent VisitorBatchRemoved(Me, Items(X, "Visitor").Select(Function(P) RemoveVisitor(P)).Where(Function(G) G IsNot Nothing).ToList)
        PushHandlers("VisitDetail") = AddressOf OnVisitDetail
        PushHandlers("Chats") = AddressOf OnChats
        PushHandlers("Chat") = AddressOf OnChat
        PushHandlers("ChatRemoved") = AddressOf OnChatRemoved
        PushHandlers("ChatRequest") = AddressOf OnChatRequest
        PushHandlers("Notification") = AddressOf OnNotification
        PushHandlers("Line") = AddressOf OnLine
        PushHandlers("ListenLine") = AddressOf OnListenLine
        PushHandlers("LineValidated") = AddressOf OnLineValidated
        PushHandlers("Typing") = ChatPart(Sub(CV) RaiseEvent ChatTypingStatusChanged(Me, CV))
        PushHandlers("Preview") = ChatPart(Sub(CV) RaiseEvent ChatPreviewUpdated(Me, CV))
        PushHandlers("Read") = ChatPart(Sub(CV) RaiseEvent ReadRecieved(Me, CV.ChatUID))
        PushHandlers("Survey") = ChatPart(Sub(CV) RaiseEvent ChatSurveyUpdated(Me, CV))
        PushHandlers("ChatVisitDetail") = ChatPart(Sub(CV) RaiseEvent ChatVisitDetailUpdated(Me, CV))
        PushHandlers("UploadComplete") = AddressOf OnUploadComplete
        PushHandlers("OperatorChatLines") = AddressOf OnOperatorChatLines
        PushHandlers("MissedChats") = AddressOf OnMissedChats
        PushHandlers("MissedChat") = Sub(X) RaiseEvent MissedChatUpdated(Me, UpdateMissedChat(X.XML))
        PushHandlers("MissedChatRemoved") = Sub(X)
                                                Dim UID As String = ValueOf(Of String)(X.XML, "ChatUID")
                                                If MissedChats.Dictionary.Remove(UID) Then RaiseEvent MissedChatRemoved(Me, UID)
                                            End Sub
        SessionResets.Add(Sub()
                              SyncLock AllChats
                                  AllChats.Clear()
                                  UnreadChats.Clear()
                              End SyncLock
                              ChattingVisitors.Dictionary.Clear()
                              ClosedChats.Dictionary.Clear()
                              MissedChats.Dictionary.Clear()
                          End Sub)
    End Sub

#Region "Visitors"

    ' Updates the held visitor of that site and GridKey, or adds one; Nothing for an unknown site.
    Private Function UpdateVisitor(ByVal Payload As String) As clsVisitor
        Dim Site As clsSite = Sites(ValueOf(Of String)(Payload, "SiteKey"))
        If Site Is Nothing Then Return Nothing
        Dim Key As String = ValueOf(Of String)(Payload, "GridKey")
        Dim V As clsVisitor = Site.Visitors(Key)
        If V Is Nothing Then
            V = New clsVisitor With {.Site = Site}
            Site.Visitors.Dictionary(Key) = V
            Site.ISDirty = True
        End If
        Dim WasChatting As Boolean = V.Chatting
        ReadInto(V, Payload)
        ' The site list shows the counts of visitors and chats.
        If V.Chatting <> WasChatting Then Site.ISDirty = True
        Return V
    End Function

    Private Function RemoveVisitor(ByVal Payload As String) As clsVisitorRemovedInfo
        Dim Site As clsSite = Sites(ValueOf(Of String)(Payload, "SiteKey"))
        Dim Key As String = ValueOf(Of String)(Payload, "GridKey")
        If Site Is Nothing OrElse Not Site.Visitors.Dictionary.Remove(Key) Then Return Nothing
        Site.ISDirty = True
        Return New clsVisitorRemovedInfo With {.Site = Site, .VisitorKey = Key}
    End Function

    ' A site's whole visitor list: the listed ones are updated, the others removed.
    Private Sub OnVisitors(ByVal X As clsXML)
        Dim Site As clsSite = Sites(ValueOf(Of String)(X.XML, "SiteKey"))
        If Site Is Nothing Then Return
        Dim Listed As List(Of clsVisitor) = Items(X, "Visitor").Select(Function(P) UpdateVisitor(P)).Where(Function(V) V IsNot Nothing).ToList
        Dim Gone As New List(Of clsVisitorRemovedInfo)
        For Each Key As String In Site.Visitors.Dictionary.Where(Function(KV) Not Listed.Contains(KV.Value)).Select(Function(KV) KV.Key).ToList
            Site.Visitors.Dictionary.Remove(Key)
            Gone.Add(New clsVisitorRemovedInfo With {.Site = Site, .VisitorKey = Key})
        Next
        If Gone.Count > 0 Then RaiseEvent VisitorBatchRemoved(Me, Gone)
        RaiseEvent VisitorBatchUpdated(Me, Listed)
    End Sub

    Private Sub OnVisitDetail(ByVal X As clsXML)
        Dim Site As clsSite = Sites(ValueOf(Of String)(X.XML, "SiteKey"))
        Dim V As clsVisitor = If(Site Is Nothing, Nothing, Site.Visitors(ValueOf(Of String)(X.XML, "GridKey")))
        If V Is Nothing Then Return
        If V.VisitDetail Is Nothing Then V.VisitDetail = New clsVisitDetail
        ReadInto(V.VisitDetail, Element(X.XML, "VisitDetail"))
        V.VisitDetailUpdated = True
        RaiseEvent VisitorDetailUpdated(Me, V)
    End Sub

    Private Shared Function PayloadOfVisitor(ByVal Site As clsSite, ByVal GridKey As String) As clsXML
        Dim X As clsXML = NewPayload()
        X.Append(Site.SiteKey, "SiteKey")
        X.Append(GridKey, "GridKey")
        Return X
    End Function

    ''' <summary>Asks for the full detail of a visitor on a site now; VisitorDetailUpdated follows with V.VisitDetail.</summary>
    Public Sub GetVisitDetail(ByVal V As clsVisitor)
        If V IsNot Nothing AndAlso V.Site IsNot Nothing Then Send("GetVisitDetail", PayloadOfVisitor(V.Site, V.GridKey))
    End Sub

    ''' <summary>Invites a visitor to chat with the site's invitation of that number (clsDynamicInvite.Number).</summary>
    Public Sub SendInvite(ByVal V As clsVisitor, ByVal InviteNumber As Integer)
        If V Is Nothing OrElse V.Site Is Nothing Then Return
        Dim X As clsXML = PayloadOfVisitor(V.Site, V.GridKey)
        X.Append(InviteNumber, "InviteNumber")
        Send("Invite", X)
    End Sub

    ''' <summary>Saves the contact details of a visit (SiteKey, VisitNumber and the Contact… fields).</summary>
    Public Sub SendVisitorContact(ByVal Detail As clsVisitDetail)
        If Detail Is Nothing Then Return
        Dim X As clsXML = NewPayload()
        For Each P As Reflection.PropertyInfo In GetType(clsVisitDetail).GetProperties.Where(Function(Q) Q.Name = "SiteKey" OrElse Q.Name = "VisitNumber" OrElse Q.Name.StartsWith("Contact"))
            X.Append(P.GetValue(Detail), P.Name)
        Next
        Send("VisitorContact", X)
    End Sub

    ''' <summary>Ends the chat and bars the visitor's IP address.</summary>
    Public Sub BlockVisitor(ByVal CV As clsChattingVisitor)
        Send("BlockVisitor", ChatPayload(CV))
    End Sub

#End Region

#Region "Chats: the list"

    ' The chat of that key wherever it is; an operator chat ("^" & connection) is made when its operator is connected.
    Private Function ChatFor(ByVal Key As String) As clsChattingVisitor
        Dim CV As clsChattingVisitor = Nothing
        SyncLock AllChats
            If AllChats.TryGetValue(Key, CV) Then Return CV
        End SyncLock
        Dim Connection As Integer
        If Not Key.StartsWith("^") OrElse Not Integer.TryParse(Key.Substring(1), Connection) Then Return Nothing
        CV = ChattingVisitors(Key)
        If CV Is Nothing Then CV = ChattingVisitors.AddChatWithOperator(ConnectedUsers.ConnectedUserFromConnection(Connection), False)
        If CV IsNot Nothing Then
            SyncLock AllChats
                AllChats(Key) = CV
            End SyncLock
        End If
        Return CV
    End Function

    ' The held chat of this clsChat (client-made operator chats included); Nothing when none.
    Private Function ChatOf(ByVal Chat As clsChat) As clsChattingVisitor
        SyncLock AllChats
            Dim CV As clsChattingVisitor = AllChats.Values.FirstOrDefault(Function(C) C.Chat Is Chat)
            If CV IsNot Nothing Then Return CV
        End SyncLock
        Return ChattingVisitors.Dictionary.Values.FirstOrDefault(Function(C) C.Chat Is Chat)
    End Function

    ' Updates (or makes) the chat of a Chat payload; an open one is in ChattingVisitors, also when it comes back from ClosedChats.
    Private Function UpdateChat(ByVal Payload As String, ByRef IsNew As Boolean) As clsChattingVisitor
        Dim Key As String = ValueOf(Of String)(Payload, "ChatUID")
        Dim CV As clsChattingVisitor = Nothing
        SyncLock AllChats
            IsNew = Not AllChats.TryGetValue(Key, CV)
            If IsNew Then
                CV = New clsChattingVisitor(Me)
                AllChats(Key) = CV
            End If
        End SyncLock
        ReadInto(CV, Payload)
        CV.Site = Sites(ValueOf(Of String)(Payload, "SiteKey"))
        If CRMEndpoint.Length > 0 AndAlso CV.Site IsNot Nothing AndAlso CV.Site.CRMSettings.Enabled Then CV.CRMURL = CRMAddress(CV.Site, Key)
        If Not CV.Chat.IsClosed Then
            ClosedChats.RemoveChat(Key)
            ChattingVisitors.Dictionary(Key) = CV
            CV.IsRemoved = False
        End If
        Return CV
    End Function

    Private Function CRMAddress(ByVal Site As clsSite, ByVal ChatUID As String) As String
        Return CRMEndpoint & "chat?sitekey=" & Uri.EscapeDataString(Site.SiteKey) & "&chatuid=" & Uri.EscapeDataString(ChatUID)
    End Function

    ' What decides between ChatUpdated and ChattingVisitorUpdated: the chat's state rather than its header data.
    Private Shared Function StateOf(ByVal CV As clsChattingVisitor) As String
        Return String.Join("|", CV.Chat.IsActive, CV.Chat.IsClosed, CV.Chat.IsFinishedByVisitor, CV.TalkingToConnection, CV.QueuePosition, CV.Chat.IsMonitoredByMe, CV.Chat.IsChatWasAquired)
    End Function

    Private Sub OnChats(ByVal X As clsXML)
        For Each Payload As String In Items(X, "Chat")
            UpdateChat(Payload, False)
        Next
        RaiseEvent ChattingVisitorsUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub OnChat(ByVal X As clsXML)
        Dim Key As String = ValueOf(Of String)(X.XML, "ChatUID")
        Dim Before As clsChattingVisitor = Nothing
        SyncLock AllChats
            AllChats.TryGetValue(Key, Before)
        End SyncLock
        Dim WasMine As Boolean = Before IsNot Nothing AndAlso Before.TalkingToMe
        Dim WasMonitoring As Boolean = Before IsNot Nothing AndAlso Before.Chat.IsMonitoredByMe
        Dim OldState As String = If(Before Is Nothing, "", StateOf(Before))
        Dim IsNew As Boolean
        Dim CV As clsChattingVisitor = UpdateChat(X.XML, IsNew)
        If CV.TalkingToMe AndAlso Not WasMine Then
            RaiseEvent ChatAccepted(Me, CV)
        ElseIf CV.Chat.IsMonitoredByMe AndAlso Not WasMonitoring Then
            RaiseEvent ChatMonitorAccepted(Me, CV)
        ElseIf IsNew OrElse StateOf(CV) = OldState Then
            RaiseEvent ChattingVisitorUpdated(Me, CV)
        Else
            RaiseEvent ChatUpdated(Me, CV)
        End If
    End Sub

    ' The chat left this operator's view: a closed chat I had goes to ClosedChats (same instance), any other is dropped.
    Private Sub OnChatRemoved(ByVal X As clsXML)
        Dim Key As String = ValueOf(Of String)(X.XML, "ChatUID")
        Dim CV As clsChattingVisitor = Nothing
        SyncLock AllChats
            If Not AllChats.TryGetValue(Key, CV) Then Return
        End SyncLock
        If CV.Chat.IsClosed AndAlso CV.HasTalkedToMe Then
            ChattingVisitors.RemoveChat(Key)
            ClosedChats.Dictionary(Key) = CV
        Else
            DropChat(Key, CV)
        End If
        RaiseEvent ChattingVisitorRemoved(Me, CV.Connection)
    End Sub

    ' Forgets a chat that left this operator's view.
    Private Sub DropChat(ByVal Key As String, ByVal CV As clsChattingVisitor)
        ChattingVisitors.RemoveChat(Key)
        SyncLock AllChats
            AllChats.Remove(Key)
            UnreadChats.Remove(CV.Chat)
        End SyncLock
        CV.IsRemoved = True
    End Sub

    Private Sub OnChatRequest(ByVal X As clsXML)
        Dim E As New clsEventChatRequest
        ReadInto(E, X.XML)
        E.FromSite = Sites(ValueOf(Of String)(X.XML, "SiteKey"))
        RaiseEvent ChatRequest(Me, E)
    End Sub

    ' Monitor requests and missed chats get their text from the TextStrings (Value, Value2, Value3 fill %VALUE%…); others carry Text.
    Private Sub OnNotification(ByVal X As clsXML)
        Dim E As New clsEventNotification
        ReadInto(E, X.XML)
        Dim Template As String = Nothing
        Select Case E.PopupType
            Case clsEventNotification.ePopupType.MonitorRequest : Template = TextStrings.MonitorRequest
            Case clsEventNotification.ePopupType.MissedChat : Template = TextStrings.MissedChatWith
            Case clsEventNotification.ePopupType.MissedChatCallBack, clsEventNotification.ePopupType.TimeoutMessage : Template = TextStrings.CallBackWith
        End Select
        If Template IsNot Nothing Then
            E.Text = Template.Replace("%VALUE%", ValueOf(Of String)(X.XML, "Value")).Replace("%VALUE2%", ValueOf(Of String)(X.XML, "Value2")).Replace("%VALUE3%", ValueOf(Of String)(X.XML, "Value3"))
        End If
        RaiseEvent Notification(Me, E)
    End Sub

    ' A push that changes part of a chat, named as clsChat's properties, then the event that tells the client.
    Private Function ChatPart(ByVal Raise As Action(Of clsChattingVisitor)) As Action(Of clsXML)
        Return Sub(X)
                   Dim CV As clsChattingVisitor = ChatFor(ValueOf(Of String)(X.XML, "ChatUID"))
                   If CV Is Nothing Then Return
                   ReadInto(CV.Chat, X.XML)
                   Raise(CV)
               End Sub
    End Function

#End Region

#Region "Chats: lines"

    Private Function NewLine(ByVal Payload As String) As clsChatLine
        Dim L As New clsChatLine(ValueOf(Of Date)(Payload, "Dated"))
        ReadInto(L, Payload)
        L.LineID = ValueOf(Of Integer)(Payload, "LineID")
        If L.IsLeftMessage AndAlso L.Text.Length = 0 Then L.Text = TextStrings.HasLeftTheConversation.Replace("%VALUE%", If(L.IsOperator, L.OperatorName, L.VisitorName))
        Return L
    End Function

    ' A line of the visitor, or of the other operator in an operator chat.
    Private Shared Function IsTheirMessage(ByVal L As clsChatLine) As Boolean
        Return Not (L.IsOperator Or L.IsServerMessage Or L.IsTransferLine Or L.IsFinish Or L.IsLeftMessage)
    End Function

    ' Appends a new line (IsNew); a line already held (same LineID, e.g. when a chat is shown again) is skipped.
    Private Sub OnLine(ByVal X As clsXML)
        Dim CV As clsChattingVisitor = ChatFor(ValueOf(Of String)(X.XML, "ChatUID"))
        If CV Is Nothing Then Return
        Dim L As clsChatLine = NewLine(X.XML)
        If L.LineID > 0 AndAlso CV.Chat.ChatLines.Any(Function(O) O.LineID = L.LineID) Then Return
        L.IsNew = True
        CV.Chat.ChatLines.Add(L)
        If IsTheirMessage(L) Then
            SyncLock AllChats
                UnreadChats.Add(CV.Chat)
            End SyncLock
            ' A sent line ends the typing and its preview.
            If CV.IsOtherOperator Then
                CV.Chat.IsOtherOperatorTyping = False
            Else
                CV.Chat.IsVisitorTyping = False
                CV.Chat.PreviewMessage = ""
            End If
        End If
        RaiseEvent ChatLineReceived(Me, CV)
    End Sub

    ' A line of someone else's chat for a supervisor in listen mode.
    Private Sub OnListenLine(ByVal X As clsXML)
        Dim CV As clsChattingVisitor = ChatFor(ValueOf(Of String)(X.XML, "ChatUID"))
        If CV Is Nothing Then Return
        Dim L As clsChatLine = NewLine(X.XML)
        L.IsNewForListen = True
        CV.ChatListenLines.Add(L)
        RaiseEvent ChattingVisitorListeningUpdated(Me, CV)
    End Sub

    ' The visitor entered the two-factor code: the line the code was sent from is validated.
    Private Sub OnLineValidated(ByVal X As clsXML)
        Dim CV As clsChattingVisitor = ChatFor(ValueOf(Of String)(X.XML, "ChatUID"))
        Dim Code As String = ValueOf(Of String)(X.XML, "Code")
        If CV Is Nothing OrElse Code.Length = 0 Then Return
        For Each L As clsChatLine In CV.Chat.ChatLines.Where(Function(O) O.TwoFactorCode = Code)
            L.IsEmailValidated = True
            L.IsUpdated = True
        Next
        RaiseEvent ChatUIDUpdated(Me, CV.ChatUID)
    End Sub

    ' A file the operator uploaded into the chat is on the server; the client then sends it (SendFile with LastUploadedFile).
    Private Sub OnUploadComplete(ByVal X As clsXML)
        Dim CV As clsChattingVisitor = ChatFor(ValueOf(Of String)(X.XML, "ChatUID"))
        If CV Is Nothing Then Return
        CV.LastUploadedFile = ValueOf(Of String)(X.XML, "FileName")
        If CV.Site IsNot Nothing AndAlso Not CV.Site.UploadedFiles.Contains(CV.LastUploadedFile) Then CV.Site.UploadedFiles.Add(CV.LastUploadedFile)
        RaiseEvent ChatUploadComplete(Me, CV)
    End Sub

    ' Older lines of an operator chat, inserted above the held ones in their order.
    Private Sub OnOperatorChatLines(ByVal X As clsXML)
        Dim CV As clsChattingVisitor = ChatFor(ValueOf(Of String)(X.XML, "ChatUID"))
        If CV Is Nothing Then Return
        Dim Older As List(Of clsChatLine) = Elements(Element(X.XML, "Lines")).Select(Function(E) NewLine(E.Value)).
            Where(Function(L) Not CV.Chat.ChatLines.Any(Function(O) O.LineID = L.LineID)).ToList
        For Each L As clsChatLine In Older
            L.IsPreviousOperatorLine = True
            L.IsNew = True
        Next
        CV.Chat.ChatLines.InsertRange(0, Older)
        CV.IsOtherOperatorLowestLineID = ValueOf(Of Integer)(X.XML, "IsOtherOperatorLowestLineID")
        CV.IsOtherOperatorLoadedAllLines = ValueOf(Of Boolean)(X.XML, "IsOtherOperatorLoadedAllLines")
        CV.IsOtherOperatorLoadNotAvailable = ValueOf(Of Boolean)(X.XML, "IsOtherOperatorLoadNotAvailable")
        RaiseEvent ChatOperatorPreviousLinesReceived(Me, CV)
    End Sub

    ' The payload of a chat command: the chat's key (for an operator chat "^" & their connection), then Name, Value pairs.
    Private Shared Function ChatPayload(ByVal CV As clsChattingVisitor, ParamArray NamesAndValues() As Object) As clsXML
        Dim X As clsXML = NewPayload()
        X.Append(CV.ChatUID, "ChatUID")
        For i As Integer = 0 To NamesAndValues.Length - 2 Step 2
            X.Append(NamesAndValues(i + 1), CStr(NamesAndValues(i)))
        Next
        Return X
    End Function

    ' The operator's own line, added at once because the client redraws right after sending; a monitor's line is a whisper.
    Private Sub AddOwnLine(ByVal CV As clsChattingVisitor, ByVal Text As String, Optional ByVal FileURL As String = "")
        CV.Chat.ChatLines.Add(New clsChatLine(CV.CurrentTime) With {.Text = Text, .IsOperator = True, .OperatorName = MyConnectedUser.MyName,
                              .IsLink = FileURL.Length > 0, .FileURL = FileURL, .Whispered = CV.Chat.IsMonitoredByMe And Not CV.TalkingToMe, .IsNew = True})
    End Sub

    ''' <summary>Sends a line to the visitor (to the other operator in an operator chat; a monitoring operator's line is whispered to the chat's operator).</summary>
    Public Sub SendChatMessage(ByVal CV As clsChattingVisitor, ByVal Text As String)
        If CV Is Nothing OrElse String.IsNullOrEmpty(Text) Then Return
        Send("ChatMessage", ChatPayload(CV, "Text", Text))
        CV.Chat.HasBeenRead = False
        AddOwnLine(CV, Text)
    End Sub

    ''' <summary>Sends a link the visitor can open. WithText: the link is also part of a text message that follows, which then carries it in the chat.</summary>
    Public Sub SendLink(ByVal CV As clsChattingVisitor, ByVal URL As String, ByVal WithText As Boolean)
        If CV Is Nothing OrElse String.IsNullOrEmpty(URL) Then Return
        Send("ChatLink", ChatPayload(CV, "URL", URL, "WithText", WithText))
        If Not WithText Then AddOwnLine(CV, URL, URL)
    End Sub

    ''' <summary>Tells the other side that the operator has read the chat; sent only when something arrived since the last time.</summary>
    Public Sub SendRead(ByVal Chat As clsChat)
        If Chat Is Nothing Then Return
        SyncLock AllChats
            If Not UnreadChats.Remove(Chat) Then Return
        End SyncLock
        Dim CV As clsChattingVisitor = ChatOf(Chat)
        If CV IsNot Nothing Then Send("ChatRead", ChatPayload(CV))
    End Sub

    ''' <summary>Called by clsChat when the client changes IsOperatorTyping: the visitor, or the other operators in the chat, see it.</summary>
    Friend Sub SendOperatorTyping(ByVal Chat As clsChat)
        Dim CV As clsChattingVisitor = ChatOf(Chat)
        If CV IsNot Nothing Then Send("ChatTyping", ChatPayload(CV, "IsTyping", Chat.IsOperatorTyping))
    End Sub

    ''' <summary>Sends a file to the visitor (or other operator): its name and, on 18+ servers, the URL DocumentSaveOnServer gave. True when sent.</summary>
    Public Function SendFile(ByVal CV As clsChattingVisitor, ByVal FileName As String, ByVal URL As String) As Boolean
        If CV Is Nothing Then Return False
        Dim Reply As clsXML = Ask("SendFile", ChatPayload(CV, "FileName", FileName, "URL", If(URL, "")))
        If Reply Is Nothing Then Return False
        AddOwnLine(CV, FileName, ValueOf(Of String)(Reply.XML, "FileURL"))
        Return True
    End Function

    ''' <summary>Uploads a local file into the chat (servers before 18); ChatUploadComplete follows with LastUploadedFile.</summary>
    Public Sub UploadFile(ByVal CV As clsChattingVisitor, ByVal FileName As String)
        If CV Is Nothing Then Return
        Try
            Send("UploadFile", ChatPayload(CV, "FileName", Path.GetFileName(FileName), "Content", Convert.ToBase64String(File.ReadAllBytes(FileName))))
        Catch ex As Exception
            RaiseOnUiThread(Sub() RaiseEvent UserErrorMessageReceived(Me, ex.Message))
        End Try
    End Sub

    ''' <summary>Asks the visitor to upload a file. True when the server passed the request on.</summary>
    Public Function RequestFile(ByVal CV As clsChattingVisitor) As Boolean
        Return CV IsNot Nothing AndAlso Ask("RequestFile", ChatPayload(CV)) IsNot Nothing
    End Function

    ''' <summary>Asks the visitor to fill an on-demand field; the answer arrives as ChatSurveyUpdated. True when the server passed it on.</summary>
    Public Function RequestDynamicField(ByVal CV As clsChattingVisitor, ByVal FieldName As String, ByVal Prompt As String) As Boolean
        Return CV IsNot Nothing AndAlso Ask("RequestField", ChatPayload(CV, "FieldName", FieldName, "Prompt", Prompt)) IsNot Nothing
    End Function

    ''' <summary>Asks the visitor for a payment (field "Payment"); the answer arrives as ChatSurveyUpdated.</summary>
    Public Function RequestDynamicFieldCustom(ByVal CV As clsChattingVisitor, ByVal Payment As clsPaymentRequest, ByVal Prompt As String) As Boolean
        If CV Is Nothing OrElse Payment Is Nothing Then Return False
        Dim X As clsXML = ChatPayload(CV, "FieldName", "Payment", "Prompt", Prompt)
        X.XMLSectionStart("Payment")
        X.Append(Payment.Provider, "Provider")
        X.Append(Payment.AccountId, "AccountId")
        X.Append(Payment.Amount.ToString(CultureInfo.InvariantCulture), "Amount")
        X.Append(Payment.Description, "Description")
        X.Append(Payment.Reference, "Reference")
        X.XMLSectionEnd("Payment")
        Return Ask("RequestField", X) IsNot Nothing
    End Function

    ''' <summary>Sends the e-mail with a two-factor code; the line is validated (IsEmailValidated) once the visitor types the code. True when sent.</summary>
    Public Function SendTwoFactorAuthRequest(ByVal CV As clsChattingVisitor, ByVal EmailAddress As String, ByVal Code As String, ByVal SendingMessage As String, ByVal ShowingMessage As String, ByVal VisitorMessage As String) As Boolean
        If CV Is Nothing Then Return False
        If Ask("TwoFactor", ChatPayload(CV, "EmailAddress", EmailAddress, "Code", Code, "SendingMessage", SendingMessage, "VisitorMessage", VisitorMessage)) Is Nothing Then Return False
        CV.Chat.AddLine(ShowingMessage, True)
        RaiseOnUiThread(Sub() RaiseEvent ChatUpdated(Me, CV))
        Return True
    End Function

    Public Sub SendChatTags(ByVal CV As clsChattingVisitor)
        If CV Is Nothing Then Return
        Dim X As clsXML = ChatPayload(CV)
        X.XMLSectionStart("Tags")
        For Each Tag As String In CV.Chat.Tags
            X.Append(Tag, "Tag")
        Next
        X.XMLSectionEnd("Tags")
        Send("ChatTags", X)
    End Sub

    ''' <summary>Switches the server's translation of the chat on or off.</summary>
    Public Sub SendChatTranslation(ByVal CV As clsChattingVisitor, ByVal Translate As Boolean)
        If CV Is Nothing Then Return
        CV.Chat.Translation = Translate
        Send("ChatTranslation", ChatPayload(CV, "Translation", Translate))
    End Sub

    Public Sub SendChatEvent(ByVal CV As clsChattingVisitor, ByVal Evt As clsChatEvent.ChatEvent)
        If CV IsNot Nothing Then Send("ChatEvent", ChatPayload(CV, "Event", Evt.ToString))
    End Sub

    ''' <summary>Asks for older lines of an operator chat, below IsOtherOperatorLowestLineID (0: the newest) and matching ChatSearchText.</summary>
    Public Sub SendGetOperatorChatLines(ByVal CV As clsChattingVisitor)
        If CV IsNot Nothing Then Send("GetOperatorChatLines", ChatPayload(CV, "LowestLineID", CV.IsOtherOperatorLowestLineID, "SearchText", CV.ChatSearchText))
    End Sub

#End Region

#Region "Chats: taking, monitoring, transferring, ending"

    ''' <summary>Takes a waiting (or queued) chat; ChatAccepted follows.</summary>
    Public Sub StartChat(ByVal CV As clsChattingVisitor)
        If CV IsNot Nothing Then Send("StartChat", ChatPayload(CV))
    End Sub

    ''' <summary>Starts monitoring another operator's chat (supervisors and team leaders); ChatMonitorAccepted follows.</summary>
    Public Sub StartMonitor(ByVal CV As clsChattingVisitor)
        If CV IsNot Nothing Then Send("StartMonitor", ChatPayload(CV))
    End Sub

    ''' <summary>Asks the supervisors to monitor this chat; the note is added to the chat here.</summary>
    Public Sub RequestMonitor(ByVal CV As clsChattingVisitor)
        If CV Is Nothing Then Return
        Send("RequestMonitor", ChatPayload(CV))
        CV.Chat.AddLine(TextStrings.RequestedMonitor, True)
    End Sub

    ''' <summary>Takes over a chat this operator monitors; blocking. True when done; Greeting is then this operator's greeting.</summary>
    Public Function AquireChat(ByVal CV As clsChattingVisitor) As Boolean
        If CV Is Nothing Then Return False
        Dim Reply As clsXML = Ask("AquireChat", ChatPayload(CV))
        If Reply Is Nothing Then Return False
        ReadInto(CV, Reply.XML)
        Return True
    End Function

    ''' <summary>Reopens a closed chat whose visitor is still there: AutoReply True takes it, False returns it to the queue. Blocking.</summary>
    Public Function RecoverChat(ByVal CV As clsChattingVisitor, Optional ByVal AutoReply As Boolean = False) As Boolean
        Return CV IsNot Nothing AndAlso Ask("RecoverChat", ChatPayload(CV, "AutoReply", AutoReply)) IsNot Nothing
    End Function

    Public Function TransferChat(ByVal CV As clsChattingVisitor, ByVal ToUser As clsConnectedUser) As Boolean
        Return ToUser IsNot Nothing AndAlso Transfer(CV, "Operator", ToUser.Connection.ToString)
    End Function

    Public Function TransferChatToAll(ByVal CV As clsChattingVisitor) As Boolean
        Return Transfer(CV, "All", "")
    End Function

    Public Function TransferChatToDepartment(ByVal CV As clsChattingVisitor, ByVal Department As String) As Boolean
        Return Transfer(CV, "Department", Department)
    End Function

    Public Function TransferChatToSkill(ByVal CV As clsChattingVisitor, ByVal SkillID As String) As Boolean
        Return Transfer(CV, "Skill", SkillID)
    End Function

    Public Function TransferChatToQueue(ByVal CV As clsChattingVisitor, ByVal QueueNumber As Integer) As Boolean
        Return Transfer(CV, "Queue", QueueNumber.ToString)
    End Function

    ' Blocking; the receivers get ChatRequest with IsTransfer and the operator's transfer message. A refusal is noted in the chat.
    Private Function Transfer(ByVal CV As clsChattingVisitor, ByVal Kind As String, ByVal Target As String) As Boolean
        If CV Is Nothing Then Return False
        Dim Err As String = ReplyError(Request("Transfer", ChatPayload(CV, "Kind", Kind, "Target", If(Target, ""), "Message", OperatorTransferMessage)))
        If Err.Length = 0 Then Return True
        CV.Chat.AddLine(TextStrings.TransferredUnable & ": " & Err, True)
        Return False
    End Function

    ''' <summary>Closes the chat; it moves to ClosedChats, where a required wrap-up waits.</summary>
    Public Sub EndChat(ByVal CV As clsChattingVisitor)
        If CV IsNot Nothing Then Send("EndChat", ChatPayload(CV))
    End Sub

    ''' <summary>Closes the chat without ending it for the visitor, who may write again (the chat then waits anew) or be recovered.</summary>
    Public Sub SoftCloseChat(ByVal CV As clsChattingVisitor)
        If CV IsNot Nothing Then Send("SoftCloseChat", ChatPayload(CV))
    End Sub

    ''' <summary>Leaves the chat without ending it: a monitor stops monitoring, the chat's operator hands it back to the queue, an operator chat is dropped here.</summary>
    Public Sub LeaveChat(ByVal CV As clsChattingVisitor)
        If CV Is Nothing Then Return
        Send("LeaveChat", ChatPayload(CV))
        If Not CV.IsOtherOperator Then Return
        DropChat(CV.ChatUID, CV)
        RaiseOnUiThread(Sub() RaiseEvent ChattingVisitorRemoved(Me, CV.Connection))
    End Sub

    ''' <summary>Leaves every visitor chat this operator has or monitors (before logging out).</summary>
    ''' <param name="p1">Always True at the callers; its meaning is not shown, so it is not used.</param>
    Public Sub LeaveAllChats(ByVal p1 As Boolean)
        For Each CV As clsChattingVisitor In ChattingVisitors.Dictionary.Values.Where(Function(C) Not C.IsOtherOperator AndAlso C.Chat.IsActive AndAlso (C.TalkingToMe Or C.Chat.IsMonitoredByMe)).ToList
            LeaveChat(CV)
        Next
    End Sub

    ''' <summary>Sends the chosen wrap-up (Chat.WrapUp.Value) and marks it sent.</summary>
    Public Sub SendChatWrapUp(ByVal CV As clsChattingVisitor)
        If CV Is Nothing Then Return
        Send("ChatWrapUp", ChatPayload(CV, "Value", CV.Chat.WrapUp.Value))
        CV.Chat.WrapUp.Sent = True
    End Sub

    ''' <summary>Has the server mail (or text) the chat's transcript.</summary>
    Public Sub SendTranscript(ByVal CV As clsChattingVisitor, ByVal EmailTo As String, ByVal EmailFrom As String, ByVal Subject As String, ByVal AsSMS As Boolean, ByVal AsPDF As Boolean)
        If CV IsNot Nothing Then Send("SendTranscript", ChatPayload(CV, "EmailTo", EmailTo, "EmailFrom", EmailFrom, "Subject", Subject, "AsSMS", AsSMS, "AsPDF", AsPDF))
    End Sub

#End Region

#Region "Missed chats"

    ' Updates the held missed chat of that ChatUID, or adds one; its visitor's lines go into PreviousChat.Chat once.
    Private Function UpdateMissedChat(ByVal Payload As String) As clsChatMissed
        Dim UID As String = ValueOf(Of String)(Payload, "ChatUID")
        Dim MC As clsChatMissed = MissedChats(UID)
        If MC Is Nothing Then
            MC = New clsChatMissed
            MissedChats.Dictionary(UID) = MC
        End If
        ReadInto(MC, Payload)
        MC.Site = Sites(ValueOf(Of String)(Payload, "SiteKey"))
        MC.PreviousChat.Site = MC.Site
        If CRMEndpoint.Length > 0 AndAlso MC.Site IsNot Nothing AndAlso MC.Site.CRMSettings.Enabled Then MC.CRMURL = CRMAddress(MC.Site, UID)
        If Not MC.PreviousChat.ChatDetailReceived Then
            MC.PreviousChat.Chat.ChatLines.AddRange(Elements(Element(Payload, "Lines")).Select(Function(E) NewLine(E.Value)))
            MC.PreviousChat.ChatDetailReceived = True
        End If
        Return MC
    End Function

    Private Sub OnMissedChats(ByVal X As clsXML)
        ReplaceAll(MissedChats.Dictionary, X, "MissedChat", Function(P) UpdateMissedChat(P).ChatUID)
        RaiseEvent MissedChatsUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub SendMissedChatResponse(ByVal MC As clsChatMissed, ByVal Action As String)
        Dim X As clsXML = NewPayload()
        X.Append(MC.ChatUID, "ChatUID")
        X.Append(Action, "Action")
        X.XMLSectionStart("Lines")
        For Each L As clsChatLine In MC.ResponseLines
            X.XMLSectionStart("Line")
            X.Append(L.Text, "Text")
            X.Append(L.FileURL, "FileURL")
            X.XMLSectionEnd("Line")
        Next
        X.XMLSectionEnd("Lines")
        Send("MissedChatResponse", X)
    End Sub

    ''' <summary>Claims the missed chat for a response; every operator sees who answers it (MissedChatUpdated).</summary>
    Public Sub MissedChatResponseStarted(ByVal MC As clsChatMissed)
        If MC Is Nothing Then Return
        MC.ResponseStarted = True
        MC.ResponseStartedBy = MyConnectedUser.UserName
        SendMissedChatResponse(MC, "Started")
    End Sub

    Public Sub MissedChatResponseCancelled(ByVal MC As clsChatMissed)
        If MC Is Nothing Then Return
        MC.ResponseStarted = False
        MC.ResponseStartedBy = ""
        SendMissedChatResponse(MC, "Cancelled")
    End Sub

    ''' <summary>Sends the response (ResponseLines) to the visitor; the missed chat is then removed (MissedChatRemoved).</summary>
    Public Sub MissedChatResponseComplete(ByVal MC As clsChatMissed)
        If MC IsNot Nothing Then SendMissedChatResponse(MC, "Complete")
    End Sub

#End Region

#Region "Video, remote session, call back"

    ''' <summary>Fills Site.VideoChatSessionServer; blocking. False with Site.VideoChatSessionError.</summary>
    Public Function GetVideoChatServer(ByVal Site As clsSite) As Boolean
        If Site Is Nothing Then Return False
        Dim Reply As clsXML = Request("GetVideoChatServer", SitePayload(Site))
        Site.VideoChatSessionError = ReplyError(Reply)
        If Site.VideoChatSessionError.Length > 0 Then Return False
        ReadInto(Site, Reply.XML)
        Return True
    End Function

    ''' <summary>Starts a video session in the chat (the visitor gets the link); blocking. True with CV.VideoChatURL.</summary>
    Public Function StartVideoChat(ByVal CV As clsChattingVisitor) As Boolean
        If CV Is Nothing Then Return False
        Dim Reply As clsXML = Ask("StartVideoChat", ChatPayload(CV))
        If Reply Is Nothing Then Return False
        ReadInto(CV, Reply.XML)
        Return True
    End Function

    Public Sub EndVideoChat(ByVal CV As clsChattingVisitor)
        If CV IsNot Nothing Then Send("EndVideoChat", ChatPayload(CV))
    End Sub

    ''' <summary>Fills Site.RemoteControlSessionServer and …Serial; blocking. False with Site.RemoteControlSessionError.</summary>
    Public Function GetRemoteSessionServer(ByVal Site As clsSite) As Boolean
        If Site Is Nothing Then Return False
        Dim Reply As clsXML = Request("GetRemoteSessionServer", SitePayload(Site))
        Site.RemoteControlSessionError = ReplyError(Reply)
        If Site.RemoteControlSessionError.Length > 0 Then Return False
        ReadInto(Site, Reply.XML)
        Return True
    End Function

    ''' <summary>Has the server phone the visitor and say SayText (sites with call back); blocking. True when the call started.</summary>
    Public Function CallBackStart(ByVal Site As clsSite, ByVal ChatUID As String, ByVal PhoneNumber As String, ByVal SayText As String) As Boolean
        If Site Is Nothing Then Return False
        Dim X As clsXML = SitePayload(Site)
        X.Append(If(ChatUID, ""), "ChatUID")
        X.Append(If(PhoneNumber, ""), "PhoneNumber")
        X.Append(If(SayText, ""), "SayText")
        Return Ask("CallBackStart", X) IsNot Nothing
    End Function

#End Region

End Class
