' Stand-in for the chat server, which can't be had here: visitors on the sites and their chats with the operators (lines, typing, read state, fields, files, transfers, monitoring, closing), missed chats, chats between operators, and the visitor a test or a person at the console plays.
Imports System.Globalization
Imports System.Threading
Imports WhosOnClientCore
Imports WhosOnClientCore.clsServer

''' <summary>
''' A visitor on a site, played from outside the server: by a test through clsChatServer's Visitor… members or by a
''' person at the console ("visitor …"). The properties show what the visitor's browser and chat window show.
''' </summary>
Public Class clsPlayedVisitor
    Public ReadOnly Property Number As Integer
    Public ReadOnly Property SiteKey As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property IP As String
    ''' <summary>The chat window, one entry per line: "Name: text", a link with its address, or a notice of the server.</summary>
    Public ReadOnly Property Transcript As New List(Of String)
    Public Property OperatorTyping As Boolean
    ''' <summary>The operator has read the visitor's last lines.</summary>
    Public Property ReadByOperator As Boolean
    ''' <summary>The on-demand field the operator asked for, "" when none.</summary>
    Public Property RequestedField As String = ""
    Public Property FileRequested As Boolean
    ''' <summary>The number of the invitation shown to the visitor, 0 when none.</summary>
    Public Property InvitedWith As Integer
    Friend ReadOnly Pages As New List(Of KeyValuePair(Of Date, String))
    Friend ReadOnly SessionStarted As Date = Now
    Friend LastSeen As Date = Now
    ''' <summary>The visit record of a visitor who came while the server runs, 0 while none.</summary>
    Friend VisitID As Integer
    Friend Chat As clsChatState
    ''' <summary>The Contact… fields the operators saved, as raw payload.</summary>
    Friend Contact As String = ""

    Friend Sub New(ByVal Number As Integer, ByVal SiteKey As String, ByVal Name As String, ByVal IP As String)
        Me.Number = Number
        Me.SiteKey = SiteKey
        Me.Name = Name
        Me.IP = IP
    End Sub
End Class

Friend Enum ChatStates
    Waiting
    Chatting
    ''' <summary>The visitor left; the operator still has the chat open.</summary>
    Finished
    Closed
End Enum

''' <summary>A visitor's chat in the server's state.</summary>
Friend Class clsChatState
    Public ChatUID As String = ""
    Public Visitor As clsPlayedVisitor
    Public Department As String = ""
    Public SkillID As String = ""
    ''' <summary>The messaging channel the visitor came through ("" for the website); such a chat is asynchronous.</summary>
    Public Channel As String = ""
    Public State As ChatStates = ChatStates.Waiting
    Public SoftClosed As Boolean
    Public Missed As Boolean
    Public FinishedByVisitor As Boolean
    Public Owner As clsSession
    Public ReadOnly Monitors As New List(Of clsSession)
    ''' <summary>Who may take it while it waits: "" all, "op:CONNECTION", "dept:NAME", "skill:ID", "queue:NUMBER".</summary>
    Public OfferTo As String = ""
    ''' <summary>The operator who transferred it away is not offered it again.</summary>
    Public NotOfferedTo As clsSession
    Public IsTransfer As Boolean
    Public TransferMessage As String = ""
    Public RequestedAt As Date = Now
    Public WaitingSince As Date = Now
    Public StartedAt As Date
    Public FinishedAt As Date
    Public ReadOnly Lines As New List(Of clsLineState)
    Public ReadOnly PreSurvey As New Dictionary(Of String, String)
    Public ReadOnly PostSurvey As New Dictionary(Of String, String)
    Public ReadOnly Tags As New List(Of String)
    Public Translation As Boolean
    Public WrapUpValue As String = ""
    ''' <summary>Contact details and notes of a ticket raised while the chat was open, as raw payload; they join its previous chat.</summary>
    Public Ticket As String = ""
    Public TwoFactorCode As String = ""
    Public CallbackStarted As Boolean
    ''' <summary>Operators who lost the chat: "acquired" or "transferred".</summary>
    Public ReadOnly LostTo As New Dictionary(Of clsSession, String)
    ''' <summary>Sessions that have the chat in their list, get its lines, were sent its request.</summary>
    Public ReadOnly SeenBy As New HashSet(Of clsSession)
    Public ReadOnly Participants As New HashSet(Of clsSession)
    Public ReadOnly Offered As New HashSet(Of clsSession)
    ''' <summary>The operator who had it last (post-chat survey answers go there).</summary>
    Public LastOwner As clsSession
End Class

''' <summary>A line of a visitor chat: Kind "" (a message), "server", "transfer", "finish", "link" or "left".</summary>
Friend Class clsLineState
    Public ID As Integer
    Public Dated As Date = Now
    Public Text As String = ""
    Public Name As String = ""
    Public ByOperator As Boolean
    Public Kind As String = ""
    Public FileURL As String = ""
    Public Whispered As Boolean
End Class

''' <summary>A line between two operators, kept for the history of their chats.</summary>
Friend Class clsOperatorLine
    Public Property ID As Integer
    Public Property Dated As Date = Now
    Public Property From As String = ""
    Public Property [To] As String = ""
    Public Property FromName As String = ""
    Public Property Text As String = ""
End Class

Partial Public Class clsChatServer
    ''' <summary>Seconds a chat may wait before it becomes a missed chat (0: never); from the data file.</summary>
    Public Property MissedChatSeconds As Integer
    ''' <summary>Seconds without a page view after which a visitor not chatting is dropped (0: never); from the data file.</summary>
    Public Property VisitorIdleSeconds As Integer
    ''' <summary>What the server would have mailed, texted or phoned (transcripts, two-factor codes, missed-chat responses, call backs).</summary>
    Public ReadOnly Property Outbox As New List(Of String)
    ''' <summary>Tells the person at the console what a played visitor sees.</summary>
    Public Event VisitorNotice(ByVal Text As String)

    Private ReadOnly PlayedVisitors As New Dictionary(Of Integer, clsPlayedVisitor)
    Private ReadOnly LiveChats As New Dictionary(Of String, clsChatState)
    Private ReadOnly MissedLiveChats As New Dictionary(Of String, clsChatState)
    Private ReadOnly MissedResponders As New Dictionary(Of String, String)
    Private ReadOnly OperatorLines As New List(Of clsOperatorLine)
    Private ReadOnly BlockedIPs As New HashSet(Of String)
    ''' <summary>Server-only settings of a site (WrapUp, VideoServer, RemoteServer, RemoteSerial) as raw payload by SiteKey.</summary>
    Private ReadOnly SiteChatSettings As New Dictionary(Of String, String)
    ' Per session: the first operator line of its time, so that older ones are its history.
    Private ReadOnly HistoryStart As New Dictionary(Of clsSession, Integer)
    Private NextVisitor As Integer = 500
    Private NextLiveChat As Integer = 1000
    Private NextLiveLine As Integer
    Private NextOperatorLine As Integer
    Private Sweeper As Timer

    Private Sub RegisterChatCommands()
        Dim D As String = If(Element(Data, "Chats"), "")
        MissedChatSeconds = ValueOf(Of Integer)(D, "MissedChatSeconds")
        VisitorIdleSeconds = ValueOf(Of Integer)(D, "VisitorIdleSeconds")
        For Each E As KeyValuePair(Of String, String) In Elements(Element(D, "SiteChats"))
            Dim Key As String = ValueOf(Of String)(E.Value, "SiteKey")
            If Not Sites.ContainsKey(Key) Then Continue For
            ' The client-side settings join the site's payload, so the operators get them with the site.
            Sites(Key) &= If(Element(E.Value, "Settings"), "")
            SiteChatSettings(Key) = E.Value
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(D, "OperatorChatLines"))
            NextOperatorLine += 1
            Dim L As New clsOperatorLine With {.ID = NextOperatorLine}
            ReadInto(L, E.Value)
            L.FromName = FullNameOf(L.From)
            OperatorLines.Add(L)
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(D, "Visitors"))
            Dim V As clsPlayedVisitor = NewVisitor(ValueOf(Of String)(E.Value, "SiteKey"), ValueOf(Of String)(E.Value, "Name"), "")
            If V IsNot Nothing Then V.Pages.Add(New KeyValuePair(Of Date, String)(Now, ValueOf(Of String)(E.Value, "Page")))
        Next
        Commands("GetVisitDetail") = AddressOf GetVisitDetail
        Commands("Invite") = AddressOf Invite
        Commands("VisitorContact") = AddressOf VisitorContact
        Commands("BlockVisitor") = AddressOf BlockVisitor
        Commands("StartChat") = AddressOf StartChat
        Commands("StartMonitor") = AddressOf StartMonitor
        Commands("RequestMonitor") = AddressOf RequestMonitor
        Commands("AquireChat") = AddressOf AquireChat
        Commands("RecoverChat") = AddressOf RecoverChat
        Commands("ChatMessage") = AddressOf ChatMessage
        Commands("ChatLink") = AddressOf ChatLink
        Commands("ChatRead") = AddressOf ChatRead
        Commands("ChatTyping") = AddressOf ChatTyping
        Commands("ChatTags") = ChatSetting(Sub(C, P)
                                               C.Tags.Clear()
                                               C.Tags.AddRange(Elements(Element(P, "Tags")).Select(Function(E) CStr(Decode(E.Value, GetType(String)))))
                                           End Sub)
        Commands("ChatTranslation") = ChatSetting(Sub(C, P) C.Translation = ValueOf(Of Boolean)(P, "Translation"))
        Commands("ChatWrapUp") = ChatSetting(Sub(C, P)
                                                 C.WrapUpValue = ValueOf(Of String)(P, "Value")
                                                 ' Chosen after the close, it goes into the previous chat too.
                                                 Dim A As clsArchivedChat = Nothing
                                                 If Not ArchivedChats.TryGetValue(C.ChatUID, A) Then Return
                                                 A.Summary = Replaced(A.Summary, "WrapUpValue", C.WrapUpValue)
                                                 PushAll("PreviousChat", ChatSummary(A))
                                             End Sub)
        Commands("ChatEvent") = AddressOf ChatEvent
        Commands("SendFile") = AddressOf SendFile
        Commands("UploadFile") = AddressOf UploadFile
        Commands("RequestFile") = AddressOf RequestFile
        Commands("RequestField") = AddressOf RequestField
        Commands("TwoFactor") = AddressOf TwoFactor
        Commands("SendTranscript") = AddressOf SendTranscript
        Commands("GetOperatorChatLines") = AddressOf GetOperatorChatLines
        Commands("Transfer") = AddressOf Transfer
        Commands("EndChat") = AddressOf EndChat
        Commands("SoftCloseChat") = AddressOf SoftCloseChat
        Commands("LeaveChat") = AddressOf LeaveChat
        Commands("MissedChatResponse") = AddressOf MissedChatResponse
        Commands("GetVideoChatServer") = Function(S, P) SiteServer(P, "VideoServer", "Video chat is not set up for this site.", "VideoChatSessionServer")
        Commands("GetRemoteSessionServer") = Function(S, P) SiteServer(P, "RemoteServer", "Remote sessions are not set up for this site.", "RemoteControlSessionServer") &
                                                 PayloadOf("RemoteControlSessionSerial", SiteChatSetting(ValueOf(Of String)(P, "SiteKey"), "RemoteSerial"))
        Commands("StartVideoChat") = AddressOf StartVideoChat
        Commands("EndVideoChat") = Function(S, P)
                                       Dim C As clsChatState = OwnChat(S, P)
                                       If C IsNot Nothing Then AddLine(C, New clsLineState With {.Kind = "server", .Text = "The video chat has ended."}, S)
                                       Return Nothing
                                   End Function
        Commands("CallBackStart") = AddressOf CallBackStart
        ReadySteps.Add(AddressOf ChatsReady)
        SessionEndSteps.Add(AddressOf ChatsOperatorLeft)
        Sweeper = New Timer(AddressOf Sweep, Nothing, 1000, 1000)
    End Sub

#Region "Playing a visitor"

    Private Function NewVisitor(ByVal SiteKey As String, ByVal Name As String, ByVal IP As String) As clsPlayedVisitor
        If Not Sites.ContainsKey(SiteKey) Then Return Nothing
        NextVisitor += 1
        ' Addresses of the documentation range: the visitors are made up.
        If String.IsNullOrEmpty(IP) Then IP = "198.51.100." & (NextVisitor Mod 250 + 1).ToString
        If BlockedIPs.Contains(IP) Then Return Nothing
        Dim V As New clsPlayedVisitor(NextVisitor, SiteKey, If(String.IsNullOrEmpty(Name), "Visitor", Name), IP)
        PlayedVisitors(V.Number) = V
        Return V
    End Function

    ''' <summary>The visitor of that number while on a site; Nothing when gone.</summary>
    Public Function Visitor(ByVal Number As Integer) As clsPlayedVisitor
        SyncLock StateLock
            Dim V As clsPlayedVisitor = Nothing
            PlayedVisitors.TryGetValue(Number, V)
            Return V
        End SyncLock
    End Function

    ''' <summary>A visitor comes to a site; Nothing for an unknown site or a blocked address. Every operator sees the visitor.</summary>
    Public Function VisitorArrive(ByVal SiteKey As String, ByVal Name As String, Optional ByVal IP As String = "") As clsPlayedVisitor
        SyncLock StateLock
            Dim V As clsPlayedVisitor = NewVisitor(SiteKey, Name, IP)
            If V IsNot Nothing Then RecordVisit(V)
            If V IsNot Nothing Then PushAll("Visitor", VisitorPayload(V))
            Return V
        End SyncLock
    End Function

    ''' <summary>The visitor views a page.</summary>
    Public Sub VisitorPage(ByVal Number As Integer, ByVal URL As String)
        SyncLock StateLock
            Dim V As clsPlayedVisitor = Nothing
            If Not PlayedVisitors.TryGetValue(Number, V) Then Return
            V.Pages.Add(New KeyValuePair(Of Date, String)(Now, URL))
            V.LastSeen = Now
            RecordVisit(V)
            PushAll("Visitor", VisitorPayload(V))
            If IsOpen(V.Chat) Then Publish(V.Chat)
        End SyncLock
    End Sub

    ''' <summary>The visitor asks for a chat, for a department or skill when given, through a messaging channel when given; the ChatUID ("" for an unknown visitor).</summary>
    Public Function VisitorChat(ByVal Number As Integer, Optional ByVal Department As String = "", Optional ByVal SkillID As String = "", Optional ByVal Channel As String = "") As String
        SyncLock StateLock
            Dim V As clsPlayedVisitor = Nothing
            If Not PlayedVisitors.TryGetValue(Number, V) Then Return ""
            If IsOpen(V.Chat) Then Return V.Chat.ChatUID
            NextLiveChat += 1
            Dim C As New clsChatState With {.ChatUID = "C" & NextLiveChat.ToString, .Visitor = V, .Department = If(Department, ""), .SkillID = If(SkillID, ""), .Channel = If(Channel, "")}
            C.OfferTo = If(C.Department.Length > 0, "dept:" & C.Department, If(C.SkillID.Length > 0, "skill:" & C.SkillID, ""))
            C.PreSurvey("Name") = V.Name
            If C.Department.Length > 0 Then C.PreSurvey("Department") = C.Department
            LiveChats(C.ChatUID) = C
            V.Chat = C
            PushAll("Visitor", VisitorPayload(V))
            Publish(C)
            Return C.ChatUID
        End SyncLock
    End Function

    ' The open chat of the visitor (a soft-closed one opens again); Nothing when none.
    Private Function VisitorsChat(ByVal Number As Integer) As clsChatState
        Dim V As clsPlayedVisitor = Nothing
        If Not PlayedVisitors.TryGetValue(Number, V) OrElse V.Chat Is Nothing Then Return Nothing
        V.LastSeen = Now
        If V.Chat.SoftClosed Then Reopen(V.Chat)
        Return If(V.Chat.State = ChatStates.Waiting OrElse V.Chat.State = ChatStates.Chatting, V.Chat, Nothing)
    End Function

    ''' <summary>The visitor types (the operators see the typing and a preview); "" stops typing.</summary>
    Public Sub VisitorType(ByVal Number As Integer, ByVal Text As String)
        SyncLock StateLock
            Dim C As clsChatState = VisitorsChat(Number)
            If C Is Nothing Then Return
            For Each S As clsSession In C.Participants.ToList
                Push(S, "Typing", PayloadOf("ChatUID", C.ChatUID) & PayloadOf("IsVisitorTyping", If(Text, "").Length > 0))
                Push(S, "Preview", PayloadOf("ChatUID", C.ChatUID) & PayloadOf("PreviewMessage", If(Text, "")))
            Next
        End SyncLock
    End Sub

    ''' <summary>The visitor sends a line (in a soft-closed chat it waits for an operator again).</summary>
    Public Sub VisitorSay(ByVal Number As Integer, ByVal Text As String)
        SyncLock StateLock
            Dim C As clsChatState = VisitorsChat(Number)
            If C Is Nothing Then Return
            AddLine(C, New clsLineState With {.Text = Text, .Name = C.Visitor.Name})
            C.Visitor.ReadByOperator = False
            If C.TwoFactorCode.Length > 0 AndAlso Text.Contains(C.TwoFactorCode) AndAlso C.Owner IsNot Nothing Then
                Push(C.Owner, "LineValidated", PayloadOf("ChatUID", C.ChatUID) & PayloadOf("Code", C.TwoFactorCode))
                C.TwoFactorCode = ""
            End If
        End SyncLock
    End Sub

    ''' <summary>The visitor has read the operator's lines; the operator sees the read mark.</summary>
    Public Sub VisitorRead(ByVal Number As Integer)
        SyncLock StateLock
            Dim C As clsChatState = VisitorsChat(Number)
            If C IsNot Nothing AndAlso C.Owner IsNot Nothing Then Push(C.Owner, "Read", PayloadOf("ChatUID", C.ChatUID) & PayloadOf("HasBeenRead", True))
        End SyncLock
    End Sub

    ''' <summary>The visitor fills a field: the pre-chat survey while the chat is open, the post-chat survey once the operator closed it.</summary>
    Public Sub VisitorField(ByVal Number As Integer, ByVal FieldName As String, ByVal Value As String)
        SyncLock StateLock
            Dim V As clsPlayedVisitor = Nothing
            If Not PlayedVisitors.TryGetValue(Number, V) OrElse V.Chat Is Nothing OrElse V.Chat.Missed Then Return
            Dim C As clsChatState = V.Chat
            Dim Post As Boolean = C.State = ChatStates.Closed
            If String.Equals(V.RequestedField, FieldName, StringComparison.OrdinalIgnoreCase) Then V.RequestedField = ""
            Dim Survey As Dictionary(Of String, String) = If(Post, C.PostSurvey, C.PreSurvey)
            Survey(FieldName) = If(Value, "")
            Dim P As String = PayloadOf("ChatUID", C.ChatUID) & Block(If(Post, "PostChatSurvey", "PreChatSurvey"), SurveyPayload(Survey) & PayloadOf("Changed", True))
            Dim Receivers As List(Of clsSession) = If(Post, New List(Of clsSession) From {C.LastOwner}, C.SeenBy.ToList)
            For Each S As clsSession In Receivers.Where(Function(X) X IsNot Nothing AndAlso X.LoggedIn)
                Push(S, "Survey", P)
            Next
        End SyncLock
    End Sub

    ''' <summary>The visitor sends a file (given a path of this machine, that file's contents; else an empty one), kept as a document; the operators get a line with its link.</summary>
    Public Sub VisitorFile(ByVal Number As Integer, ByVal FileName As String)
        SyncLock StateLock
            Dim C As clsChatState = VisitorsChat(Number)
            If C Is Nothing Then Return
            C.Visitor.FileRequested = False
            Dim Hash As String = StoreDocument(IO.Path.GetFileName(FileName), If(IO.File.Exists(FileName), IO.File.ReadAllBytes(FileName), New Byte() {}), C.Visitor.SiteKey, "", C.Visitor.Name, False)
            AddLine(C, New clsLineState With {.Kind = "link", .Text = IO.Path.GetFileName(FileName), .Name = C.Visitor.Name, .FileURL = DocumentURL(Hash)})
        End SyncLock
    End Sub

    ''' <summary>The visitor leaves the site: a chat nobody took is missed, a chat with an operator is finished.</summary>
    Public Sub VisitorLeave(ByVal Number As Integer)
        SyncLock StateLock
            Dim V As clsPlayedVisitor = Nothing
            If Not PlayedVisitors.TryGetValue(Number, V) Then Return
            Dim C As clsChatState = V.Chat
            If C IsNot Nothing AndAlso C.State = ChatStates.Waiting Then
                Miss(C)
            ElseIf C IsNot Nothing AndAlso C.State = ChatStates.Chatting Then
                C.State = ChatStates.Finished
                C.FinishedByVisitor = True
                C.FinishedAt = Now
                AddLine(C, New clsLineState With {.Kind = "finish", .Text = V.Name & " has left the chat."})
                Publish(C)
            End If
            VisitorGone(V)
            PushAll("VisitorLeft", PayloadOf("SiteKey", V.SiteKey) & PayloadOf("GridKey", V.Number.ToString))
        End SyncLock
    End Sub

    ''' <summary>Makes the visitor's waiting chat a missed chat at once, as its timeout would (console: visitor miss N).</summary>
    Public Sub MissChat(ByVal Number As Integer)
        SyncLock StateLock
            Dim V As clsPlayedVisitor = Nothing
            If PlayedVisitors.TryGetValue(Number, V) AndAlso V.Chat IsNot Nothing AndAlso V.Chat.State = ChatStates.Waiting Then Miss(V.Chat)
        End SyncLock
    End Sub

    ''' <summary>The wrap-up value the operator sent for a chat, "" when none.</summary>
    Public Function WrapUpOf(ByVal ChatUID As String) As String
        SyncLock StateLock
            Dim C As clsChatState = Nothing
            Return If(LiveChats.TryGetValue(ChatUID, C), C.WrapUpValue, "")
        End SyncLock
    End Function

    ''' <summary>
    ''' A console line "visitor …": arrive SITEKEY NAME, page N URL, chat N [DEPARTMENT] [via CHANNEL], type N TEXT, say N TEXT,
    ''' read N, field N NAME VALUE, file N FILENAME, leave N, miss N. N is the visitor's number. Returns what happened.
    ''' </summary>
    Public Function VisitorCommand(ByVal Line As String) As String
        Dim W() As String = Line.Split(New Char() {" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
        If W.Length < 3 Then Return "Usage: visitor arrive SITEKEY NAME | page|chat|type|say|read|field|file|leave|miss N [TEXT]"
        Dim Rest As String = If(W.Length > 3, W(3), "")
        If W(1) = "arrive" Then
            Dim V As clsPlayedVisitor = VisitorArrive(W(2), Rest)
            Return If(V Is Nothing, "Unknown site or blocked address.", "Visitor " & V.Number.ToString & " is on site " & W(2) & ".")
        End If
        Dim N As Integer
        If Not Integer.TryParse(W(2), N) OrElse Visitor(N) Is Nothing Then Return "No visitor " & W(2) & "."
        Select Case W(1)
            Case "page" : VisitorPage(N, Rest)
            Case "chat"
                Dim Via() As String = (" " & Rest).Split(New String() {" via "}, 2, StringSplitOptions.None)
                Return "Chat " & VisitorChat(N, Via(0).Trim, "", If(Via.Length > 1, Via(1).Trim, "")) & " requested."
            Case "type" : VisitorType(N, Rest)
            Case "say" : VisitorSay(N, Rest)
            Case "read" : VisitorRead(N)
            Case "field"
                Dim F() As String = Rest.Split(New Char() {" "c}, 2)
                VisitorField(N, F(0), If(F.Length > 1, F(1), ""))
            Case "file" : VisitorFile(N, Rest)
            Case "leave" : VisitorLeave(N)
            Case "miss" : MissChat(N)
            Case Else : Return "Unknown visitor command."
        End Select
        Return "OK"
    End Function

    ' What the visitor's window shows; the console shows it too.
    Private Sub Tell(ByVal V As clsPlayedVisitor, ByVal Text As String)
        V.Transcript.Add(Text)
        RaiseEvent VisitorNotice("visitor " & V.Number.ToString & " sees: " & Text)
    End Sub

    Private Sub VisitorGone(ByVal V As clsPlayedVisitor)
        PlayedVisitors.Remove(V.Number)
    End Sub

    Private Sub ToOutbox(ByVal Text As String)
        Outbox.Add(Text)
        RaiseEvent VisitorNotice("outbox: " & Text)
    End Sub

    ' A transcript (of a live or a previous chat) as the outbox shows it: the stand-in sends none.
    Private Sub TranscriptToOutbox(ByVal P As String, ByVal SendTo As String, ByVal LineCount As Integer)
        ToOutbox(If(ValueOf(Of Boolean)(P, "AsSMS"), "Text to ", "To ") & SendTo & ": " & ValueOf(Of String)(P, "Subject") & " (" & LineCount.ToString & " lines" & If(ValueOf(Of Boolean)(P, "AsPDF"), ", PDF", "") & ")")
    End Sub

#End Region

#Region "Chat state and its pushes"

    Private Shared Function IsOpen(ByVal C As clsChatState) As Boolean
        Return C IsNot Nothing AndAlso (C.State = ChatStates.Waiting OrElse C.State = ChatStates.Chatting)
    End Function

    Private Shared Function IsSupervisor(ByVal S As clsSession) As Boolean
        Return S.Account.HasRight("Supervisor") OrElse S.Account.HasRight("TeamLeader") OrElse S.Account.HasRight("Admin")
    End Function

    ' A waiting chat is offered to operators who may chat, by its OfferTo; not to the one who transferred it away.
    Private Shared Function Offered(ByVal S As clsSession, ByVal C As clsChatState) As Boolean
        If C.State <> ChatStates.Waiting OrElse S Is C.NotOfferedTo OrElse Not S.Account.HasRight("CanChat") Then Return False
        Dim Target As String = C.OfferTo.Substring(C.OfferTo.IndexOf(":"c) + 1)
        Select Case C.OfferTo.Split(":"c)(0)
            Case "op" : Return S.Connection.ToString = Target
            Case "dept" : Return String.Equals(S.Department, Target, StringComparison.OrdinalIgnoreCase)
            Case "skill" : Return S.Account.HasSkill(Target)
            Case Else : Return True
        End Select
    End Function

    ' The chat is in the operator's list: theirs, monitored, offered, or any open chat for a supervisor.
    Private Shared Function Sees(ByVal S As clsSession, ByVal C As clsChatState) As Boolean
        If C.State = ChatStates.Closed Then Return False
        Return C.Owner Is S OrElse C.Monitors.Contains(S) OrElse S.Account.HasRight("Supervisor") OrElse Offered(S, C)
    End Function

    ' The operator gets the chat's lines: its operator, its monitors, and those it is offered to.
    Private Shared Function GetsLines(ByVal S As clsSession, ByVal C As clsChatState) As Boolean
        Return C.State <> ChatStates.Closed AndAlso (C.Owner Is S OrElse C.Monitors.Contains(S) OrElse Offered(S, C))
    End Function

    ''' <summary>
    ''' Tells every operator the chat's state: those who see it get Chat (newcomers also its visit detail, and its lines
    ''' when they take part; a request when it is newly offered to them); those who no longer see it get its last state
    ''' and ChatRemoved.
    ''' </summary>
    Private Sub Publish(ByVal C As clsChatState)
        For Each S As clsSession In Sessions.Where(Function(X) X.LoggedIn).ToList
            If Sees(S, C) Then
                Push(S, "Chat", LiveChatPayload(C, S))
                If C.SeenBy.Add(S) Then Push(S, "ChatVisitDetail", ChatVisitDetailPayload(C))
                If Not GetsLines(S, C) Then
                    C.Participants.Remove(S)
                ElseIf C.Participants.Add(S) Then
                    For Each L As clsLineState In C.Lines
                        Push(S, "Line", LiveLinePayload(C, L))
                    Next
                End If
                If Offered(S, C) AndAlso C.Offered.Add(S) Then Push(S, "ChatRequest", RequestPayload(C))
            ElseIf C.SeenBy.Remove(S) Then
                Push(S, "Chat", LiveChatPayload(C, S))
                Push(S, "ChatRemoved", PayloadOf("ChatUID", C.ChatUID))
                C.Participants.Remove(S)
            End If
        Next
    End Sub

    ' Adds a line and sends it: the visitor sees it unless whispered, the participants but Except get it, listening supervisors get it to listen.
    Private Sub AddLine(ByVal C As clsChatState, ByVal L As clsLineState, Optional ByVal Except As clsSession = Nothing)
        NextLiveLine += 1
        L.ID = NextLiveLine
        C.Lines.Add(L)
        If Not L.Whispered AndAlso Not C.SoftClosed AndAlso PlayedVisitors.ContainsKey(C.Visitor.Number) Then Tell(C.Visitor, LineText(L))
        Dim P As String = LiveLinePayload(C, L)
        For Each S As clsSession In Sessions.Where(Function(X) X.LoggedIn AndAlso X IsNot Except).ToList
            If C.Participants.Contains(S) Then
                Push(S, "Line", P)
            ElseIf C.SeenBy.Contains(S) AndAlso Setting(S, "ListenMode") = "True" Then
                Push(S, "ListenLine", P)
            End If
        Next
    End Sub

    Private Shared Function LineText(ByVal L As clsLineState) As String
        If L.Kind = "left" Then Return L.Name & " has left the conversation."
        Dim Text As String = If(L.Name.Length > 0 AndAlso L.Kind <> "finish", L.Name & ": ", "") & L.Text
        Return If(L.FileURL.Length > 0 AndAlso L.FileURL <> L.Text, Text & " " & L.FileURL, Text)
    End Function

    ' An operator takes the chat (or takes it back): the visitor is told, the operator's greeting is sent.
    Private Sub Take(ByVal C As clsChatState, ByVal S As clsSession)
        C.Owner = S
        C.LastOwner = S
        C.State = ChatStates.Chatting
        C.SoftClosed = False
        If C.StartedAt = Date.MinValue Then C.StartedAt = Now
        C.FinishedAt = Date.MinValue
        C.OfferTo = ""
        C.NotOfferedTo = Nothing
        C.IsTransfer = False
        C.Offered.Clear()
        C.Monitors.Remove(S)
        C.LostTo.Remove(S)
        Publish(C)
        AddLine(C, New clsLineState With {.Kind = "server", .Text = S.DisplayName & " has joined the chat."})
        Dim Greeting As String = Setting(S, "Greeting")
        If Greeting.Length > 0 Then AddLine(C, New clsLineState With {.Text = Greeting, .Name = S.DisplayName, .ByOperator = True})
    End Sub

    ' The chat waits for an operator again (offered to all).
    Private Sub Reopen(ByVal C As clsChatState)
        C.Owner = Nothing
        C.State = ChatStates.Waiting
        C.SoftClosed = False
        C.FinishedAt = Date.MinValue
        C.WaitingSince = Now
        C.OfferTo = ""
        C.Offered.Clear()
        Publish(C)
    End Sub

    Private Sub CloseLiveChat(ByVal C As clsChatState, ByVal Soft As Boolean, ByVal ClosedBy As String)
        If Not Soft AndAlso C.State <> ChatStates.Finished Then AddLine(C, New clsLineState With {.Kind = "finish", .Text = "Chat closed by " & ClosedBy & "."})
        C.State = ChatStates.Closed
        C.SoftClosed = Soft
        If C.FinishedAt = Date.MinValue OrElse Soft Then C.FinishedAt = Now
        Publish(C)
        If Not Soft Then ArchiveLiveChat(C)
    End Sub

    ' A closed or missed chat becomes a previous chat of its site (ChatServer.History.vb).
    Private Sub ArchiveLiveChat(ByVal C As clsChatState)
        Dim Owner As clsSession = If(C.Owner, C.LastOwner)
        Dim X As clsXML = NewPayload()
        X.Append(If(C.StartedAt = Date.MinValue, C.RequestedAt, C.StartedAt), "StartDate")
        X.Append(C.FinishedAt, "EndDate")
        X.Append(C.Visitor.Name, "VisitorName")
        X.Append(If(Owner Is Nothing, "", Owner.Account.FullName), "TakenByUser")
        X.Append(C.Department, "TakenByDept")
        X.Append(CInt(If(C.StartedAt = Date.MinValue, C.FinishedAt, C.StartedAt).Subtract(C.RequestedAt).TotalSeconds), "WaitedForSeconds")
        X.Append(If(C.StartedAt = Date.MinValue, 0, CInt(C.FinishedAt.Subtract(C.StartedAt).TotalSeconds)), "ChattedForSeconds")
        X.Append(C.Missed, "Missed")
        X.Append(C.WrapUpValue, "WrapUpValue")
        X.Append(C.Visitor.Name, "Username")
        X.Append(C.Visitor.IP, "IPAddress")
        X.Append(C.Channel, "Channel")
        Dim Tags As String = String.Concat(C.Tags.Select(Function(T) PayloadOf("Tag", T)))
        Dim Lines As String = String.Concat(C.Lines.Select(Function(L) Block("Line", LiveLinePayload(C, L))))
        ArchiveChat(C.Visitor.SiteKey, C.ChatUID, X.GetXML & Block("Tags", Tags) & C.Ticket, Lines)
    End Sub

    ' Nobody took the chat: the visitor is told, every operator gets the missed chat and a notification.
    Private Sub Miss(ByVal C As clsChatState)
        C.State = ChatStates.Closed
        C.Missed = True
        C.FinishedAt = Now
        Publish(C)
        If PlayedVisitors.ContainsKey(C.Visitor.Number) Then Tell(C.Visitor, "Sorry, nobody is free to chat now. We will answer you as soon as we can.")
        MissedLiveChats(C.ChatUID) = C
        ArchiveLiveChat(C)
        PushAll("MissedChat", MissedPayload(C))
        PushAll("Notification", NotificationPayload(clsEventNotification.ePopupType.MissedChat, C.ChatUID, C.Visitor.Name, SiteNameOf(C.Visitor.SiteKey), ""))
    End Sub

    Private Sub Sweep(ByVal State As Object)
        SyncLock StateLock
            If MissedChatSeconds > 0 Then
                For Each C As clsChatState In LiveChats.Values.Where(Function(X) X.State = ChatStates.Waiting AndAlso X.WaitingSince.AddSeconds(MissedChatSeconds) <= Now).ToList
                    Miss(C)
                Next
            End If
            If VisitorIdleSeconds <= 0 Then Return
            Dim Idle As List(Of clsPlayedVisitor) = PlayedVisitors.Values.Where(Function(V) Not IsOpen(V.Chat) AndAlso V.LastSeen.AddSeconds(VisitorIdleSeconds) <= Now).ToList
            If Idle.Count = 0 Then Return
            For Each V As clsPlayedVisitor In Idle
                VisitorGone(V)
            Next
            PushAll("VisitorsLeft", String.Concat(Idle.Select(Function(V) Block("Visitor", PayloadOf("SiteKey", V.SiteKey) & PayloadOf("GridKey", V.Number.ToString)))))
        End SyncLock
    End Sub

    ' The initial lists of a session that logged in: visitors per site, the chats it sees with their lines, missed chats.
    Private Sub ChatsReady(ByVal S As clsSession)
        HistoryStart(S) = NextOperatorLine + 1
        For Each SiteKey As String In Sites.Keys
            Push(S, "Visitors", PayloadOf("SiteKey", SiteKey) & String.Concat(PlayedVisitors.Values.Where(Function(V) V.SiteKey = SiteKey).Select(Function(V) Block("Visitor", VisitorPayload(V)))))
        Next
        Dim Seen As List(Of clsChatState) = LiveChats.Values.Where(Function(C) Sees(S, C)).ToList
        Push(S, "Chats", String.Concat(Seen.Select(Function(C) Block("Chat", LiveChatPayload(C, S)))))
        For Each C As clsChatState In Seen
            C.SeenBy.Add(S)
            If Offered(S, C) Then C.Offered.Add(S)
            Push(S, "ChatVisitDetail", ChatVisitDetailPayload(C))
            If Not GetsLines(S, C) OrElse Not C.Participants.Add(S) Then Continue For
            For Each L As clsLineState In C.Lines
                Push(S, "Line", LiveLinePayload(C, L))
            Next
        Next
        Push(S, "MissedChats", String.Concat(MissedLiveChats.Values.Select(Function(C) Block("MissedChat", MissedPayload(C)))))
    End Sub

    ' An operator's session ended: their chats wait for another operator, what they monitored goes on without them.
    Private Sub ChatsOperatorLeft(ByVal S As clsSession)
        HistoryStart.Remove(S)
        For Each C As clsChatState In LiveChats.Values.Where(Function(X) X.State <> ChatStates.Closed).ToList
            C.SeenBy.Remove(S)
            C.Participants.Remove(S)
            C.Offered.Remove(S)
            C.Monitors.Remove(S)
            C.LostTo.Remove(S)
            If C.NotOfferedTo Is S Then C.NotOfferedTo = Nothing
            If C.Owner IsNot S Then Continue For
            If C.State = ChatStates.Finished Then
                CloseLiveChat(C, False, S.DisplayName)
            Else
                AddLine(C, New clsLineState With {.Kind = "left", .Name = S.DisplayName, .ByOperator = True})
                Reopen(C)
            End If
        Next
    End Sub

#End Region

#Region "Commands of the operators"

    ' The chat a command names; Nothing when unknown.
    Private Function ChatNamed(ByVal P As String) As clsChatState
        Dim C As clsChatState = Nothing
        LiveChats.TryGetValue(ValueOf(Of String)(P, "ChatUID"), C)
        Return C
    End Function

    ' The chat a command names when it is the operator's own open chat; Nothing otherwise.
    Private Function OwnChat(ByVal S As clsSession, ByVal P As String) As clsChatState
        Dim C As clsChatState = ChatNamed(P)
        Return If(C IsNot Nothing AndAlso C.Owner Is S AndAlso C.State = ChatStates.Chatting, C, Nothing)
    End Function

    ' The other operator of an operator chat ("^" & connection); Nothing when the key is none or they left.
    Private Function OtherOperator(ByVal P As String) As clsSession
        Dim Key As String = ValueOf(Of String)(P, "ChatUID")
        Dim Connection As Integer
        If Not Key.StartsWith("^") OrElse Not Integer.TryParse(Key.Substring(1), Connection) Then Return Nothing
        Return Sessions.FirstOrDefault(Function(X) X.LoggedIn AndAlso X.Connection = Connection)
    End Function

    Private Shared Function IsOperatorChat(ByVal P As String) As Boolean
        Return ValueOf(Of String)(P, "ChatUID").StartsWith("^")
    End Function

    ' A one-way command that stores something of a chat the operator has (or had: wrap-ups come after the close).
    Private Function ChatSetting(ByVal Apply As Action(Of clsChatState, String)) As CommandHandler
        Return Function(S, P)
                   Dim C As clsChatState = ChatNamed(P)
                   If C IsNot Nothing AndAlso (C.Owner Is S OrElse C.LastOwner Is S) Then Apply(C, P)
                   Return Nothing
               End Function
    End Function

    Private Function GetVisitDetail(ByVal S As clsSession, ByVal P As String) As String
        Dim V As clsPlayedVisitor = VisitorNamed(P)
        If V IsNot Nothing Then Push(S, "VisitDetail", PayloadOf("SiteKey", V.SiteKey) & PayloadOf("GridKey", V.Number.ToString) & Block("VisitDetail", VisitorDetailPayload(V)))
        Return Nothing
    End Function

    Private Function VisitorNamed(ByVal P As String) As clsPlayedVisitor
        Dim V As clsPlayedVisitor = Nothing
        Dim N As Integer
        If Integer.TryParse(ValueOf(Of String)(P, "GridKey"), N) AndAlso PlayedVisitors.TryGetValue(N, V) AndAlso V.SiteKey = ValueOf(Of String)(P, "SiteKey") Then Return V
        Return Nothing
    End Function

    Private Function Invite(ByVal S As clsSession, ByVal P As String) As String
        Dim V As clsPlayedVisitor = VisitorNamed(P)
        If V Is Nothing OrElse IsOpen(V.Chat) Then Return Nothing
        V.InvitedWith = ValueOf(Of Integer)(P, "InviteNumber")
        Tell(V, S.DisplayName & " invites you to chat.")
        PushAll("Visitor", VisitorPayload(V))
        Return Nothing
    End Function

    ' The contact details of a visit; the operators who have its chat see them.
    Private Function VisitorContact(ByVal S As clsSession, ByVal P As String) As String
        Dim V As clsPlayedVisitor = Nothing
        If Not PlayedVisitors.TryGetValue(ValueOf(Of Integer)(P, "VisitNumber"), V) OrElse V.SiteKey <> ValueOf(Of String)(P, "SiteKey") Then Return Nothing
        V.Contact = String.Concat(Elements(P).Where(Function(E) E.Key.StartsWith("Contact")).Select(Function(E) Block(E.Key, E.Value)))
        If V.Chat IsNot Nothing Then
            For Each T As clsSession In V.Chat.SeenBy
                Push(T, "ChatVisitDetail", ChatVisitDetailPayload(V.Chat))
            Next
        End If
        Return Nothing
    End Function

    Private Function BlockVisitor(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse C.Owner IsNot S Then Return Nothing
        BlockedIPs.Add(C.Visitor.IP)
        If C.State <> ChatStates.Closed Then CloseLiveChat(C, False, S.DisplayName)
        If PlayedVisitors.ContainsKey(C.Visitor.Number) Then
            VisitorGone(C.Visitor)
            PushAll("VisitorLeft", PayloadOf("SiteKey", C.Visitor.SiteKey) & PayloadOf("GridKey", C.Visitor.Number.ToString))
        End If
        Return Nothing
    End Function

    Private Function StartChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing Then Return Nothing
        If C.State = ChatStates.Waiting AndAlso (Offered(S, C) OrElse IsSupervisor(S)) Then
            Take(C, S)
        Else
            Push(S, "ErrorMessage", PayloadOf("Text", "The chat with " & C.Visitor.Name & " can no longer be taken."))
        End If
        Return Nothing
    End Function

    Private Function StartMonitor(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse Not IsOpen(C) OrElse C.Owner Is S OrElse C.Monitors.Contains(S) Then Return Nothing
        If Not IsSupervisor(S) Then
            Push(S, "ErrorMessage", PayloadOf("Text", "Only a supervisor or team leader may monitor chats."))
            Return Nothing
        End If
        C.Monitors.Add(S)
        Publish(C)
        Return Nothing
    End Function

    Private Function RequestMonitor(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return Nothing
        For Each T As clsSession In Sessions.Where(Function(X) X.LoggedIn AndAlso X IsNot S AndAlso IsSupervisor(X))
            Push(T, "Notification", NotificationPayload(clsEventNotification.ePopupType.MonitorRequest, C.ChatUID, S.DisplayName, C.Visitor.Name, SiteNameOf(C.Visitor.SiteKey)))
        Next
        Return Nothing
    End Function

    Private Function AquireChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse Not IsOpen(C) OrElse Not C.Monitors.Contains(S) Then Return ErrorReply("Only an operator monitoring the chat can take it over.")
        If C.Owner IsNot Nothing Then C.LostTo(C.Owner) = "acquired"
        Take(C, S)
        Return PayloadOf("Greeting", Setting(S, "Greeting"))
    End Function

    Private Function RecoverChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse C.State <> ChatStates.Closed OrElse C.Missed OrElse Not PlayedVisitors.ContainsKey(C.Visitor.Number) Then
            Return ErrorReply("The chat can no longer be recovered.")
        End If
        If ValueOf(Of Boolean)(P, "AutoReply") Then
            Take(C, S)
        Else
            Reopen(C)
        End If
        Return ""
    End Function

    ' A line of the operator: to the visitor, or whispered to the chat's operator by a monitor, or to the other operator of an operator chat.
    Private Function ChatMessage(ByVal S As clsSession, ByVal P As String) As String
        Dim Text As String = ValueOf(Of String)(P, "Text")
        If IsOperatorChat(P) Then
            OperatorMessage(S, P, Text)
            Return Nothing
        End If
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse Not IsOpen(C) Then Return Nothing
        If C.Owner Is S Then
            AddLine(C, New clsLineState With {.Text = Text, .Name = S.DisplayName, .ByOperator = True}, S)
        ElseIf C.Monitors.Contains(S) Then
            AddLine(C, New clsLineState With {.Text = Text, .Name = S.DisplayName, .ByOperator = True, .Whispered = True}, S)
        End If
        Return Nothing
    End Function

    Private Sub OperatorMessage(ByVal S As clsSession, ByVal P As String, ByVal Text As String)
        Dim T As clsSession = OtherOperator(P)
        If T Is Nothing Then
            Push(S, "ErrorMessage", PayloadOf("Text", "The operator is no longer connected."))
            Return
        End If
        NextOperatorLine += 1
        Dim L As New clsOperatorLine With {.ID = NextOperatorLine, .From = S.Account.UserName, .[To] = T.Account.UserName, .FromName = S.DisplayName, .Text = Text}
        OperatorLines.Add(L)
        Push(T, "Line", OperatorLinePayload(L, T, S))
    End Sub

    ' A link inside a text (WithText) reaches the chat with that text's ChatMessage, so only a bare link is a line of its own.
    Private Function ChatLink(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        Dim URL As String = ValueOf(Of String)(P, "URL")
        If C IsNot Nothing AndAlso Not ValueOf(Of Boolean)(P, "WithText") Then AddLine(C, New clsLineState With {.Kind = "link", .Text = URL, .FileURL = URL, .Name = S.DisplayName, .ByOperator = True}, S)
        Return Nothing
    End Function

    ' The operator read the chat: the visitor (or the other operator) sees it.
    Private Function ChatRead(ByVal S As clsSession, ByVal P As String) As String
        If IsOperatorChat(P) Then
            Dim T As clsSession = OtherOperator(P)
            If T IsNot Nothing Then Push(T, "Read", PayloadOf("ChatUID", "^" & S.Connection.ToString) & PayloadOf("HasBeenRead", True))
        Else
            Dim C As clsChatState = OwnChat(S, P)
            If C IsNot Nothing Then C.Visitor.ReadByOperator = True
        End If
        Return Nothing
    End Function

    ' The operator types: the visitor sees it from the chat's operator; the other operators in the chat see it as the other operator typing.
    Private Function ChatTyping(ByVal S As clsSession, ByVal P As String) As String
        Dim IsTyping As Boolean = ValueOf(Of Boolean)(P, "IsTyping")
        If IsOperatorChat(P) Then
            Dim T As clsSession = OtherOperator(P)
            If T IsNot Nothing Then Push(T, "Typing", PayloadOf("ChatUID", "^" & S.Connection.ToString) & PayloadOf("IsOtherOperatorTyping", IsTyping))
            Return Nothing
        End If
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse Not IsOpen(C) OrElse Not (C.Owner Is S OrElse C.Monitors.Contains(S)) Then Return Nothing
        If C.Owner Is S Then C.Visitor.OperatorTyping = IsTyping
        For Each T As clsSession In C.Participants.Where(Function(X) X IsNot S)
            Push(T, "Typing", PayloadOf("ChatUID", C.ChatUID) & PayloadOf("IsOtherOperatorTyping", IsTyping))
        Next
        Return Nothing
    End Function

    Private Function ChatEvent(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        Dim Text As String = If(ValueOf(Of String)(P, "Event") = "CobrowseStarted", "Co-browsing started.", "Co-browsing ended.")
        If C IsNot Nothing Then AddLine(C, New clsLineState With {.Kind = "server", .Text = Text})
        Return Nothing
    End Function

    Private Function FileAddress(ByVal FileName As String) As String
        Return ValueOf(Of String)(Licence, "ChatURL") & "files/" & Uri.EscapeDataString(FileName)
    End Function

    ' A file to the visitor (without a URL: one uploaded before) or to the other operator; the reply carries its address.
    Private Function SendFile(ByVal S As clsSession, ByVal P As String) As String
        Dim FileName As String = ValueOf(Of String)(P, "FileName")
        Dim URL As String = ValueOf(Of String)(P, "URL")
        If URL.Length = 0 Then URL = FileAddress(FileName)
        If IsOperatorChat(P) Then
            If OtherOperator(P) Is Nothing Then Return ErrorReply("The operator is no longer connected.")
            OperatorMessage(S, P, FileName & " " & URL)
            Return PayloadOf("FileURL", URL)
        End If
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return ErrorReply("The chat is not yours or has ended.")
        AddLine(C, New clsLineState With {.Kind = "link", .Text = FileName, .FileURL = URL, .Name = S.DisplayName, .ByOperator = True}, S)
        Return PayloadOf("FileURL", URL)
    End Function

    Private Function UploadFile(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C IsNot Nothing AndAlso ValueOf(Of String)(P, "Content").Length > 0 Then Push(S, "UploadComplete", PayloadOf("ChatUID", C.ChatUID) & PayloadOf("FileName", ValueOf(Of String)(P, "FileName")))
        Return Nothing
    End Function

    Private Function RequestFile(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return ErrorReply("The chat is not yours or has ended.")
        If Not ValueOf(Of Boolean)(Sites(C.Visitor.SiteKey), "ChatAllowFileUpload") Then Return ErrorReply("Visitors cannot send files on this site.")
        C.Visitor.FileRequested = True
        Tell(C.Visitor, S.DisplayName & " asks you to send a file.")
        Return ""
    End Function

    ' An on-demand field (or a payment) the visitor is asked to fill; the answer comes as a survey field.
    Private Function RequestField(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return ErrorReply("The chat is not yours or has ended.")
        Dim FieldName As String = ValueOf(Of String)(P, "FieldName")
        If FieldName.Length = 0 Then Return ErrorReply("No field was named.")
        C.Visitor.RequestedField = FieldName
        Dim Payment As String = Element(P, "Payment")
        Tell(C.Visitor, ValueOf(Of String)(P, "Prompt") & If(Payment Is Nothing, "", " (" & ValueOf(Of String)(Payment, "Amount") & " for " & ValueOf(Of String)(Payment, "Description") & ")"))
        Return ""
    End Function

    Private Function TwoFactor(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return ErrorReply("The chat is not yours or has ended.")
        Dim Address As String = ValueOf(Of String)(P, "EmailAddress")
        If Not Address.Contains("@") Then Return ErrorReply("That is no e-mail address.")
        C.TwoFactorCode = ValueOf(Of String)(P, "Code")
        ToOutbox("To " & Address & ": " & ValueOf(Of String)(P, "SendingMessage") & " " & C.TwoFactorCode)
        AddLine(C, New clsLineState With {.Kind = "server", .Text = ValueOf(Of String)(P, "VisitorMessage")}, S)
        Return ""
    End Function

    Private Function SendTranscript(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C IsNot Nothing AndAlso (C.Owner Is S OrElse C.LastOwner Is S) Then
            TranscriptToOutbox(P, ValueOf(Of String)(P, "EmailTo"), C.Lines.Count)
        End If
        Return Nothing
    End Function

    ' Older lines of the chat between two operators, from before this session (or below the lowest held), newest page first.
    Private Function GetOperatorChatLines(ByVal S As clsSession, ByVal P As String) As String
        Const PageSize As Integer = 20
        Dim T As clsSession = OtherOperator(P)
        Dim Result As String = PayloadOf("ChatUID", ValueOf(Of String)(P, "ChatUID"))
        If T Is Nothing Then
            Push(S, "OperatorChatLines", Result & PayloadOf("IsOtherOperatorLoadNotAvailable", True))
            Return Nothing
        End If
        Dim Below As Integer = ValueOf(Of Integer)(P, "LowestLineID")
        Dim Start As Integer = 0
        If Below <= 0 AndAlso Not HistoryStart.TryGetValue(S, Start) Then Start = NextOperatorLine + 1
        If Below <= 0 Then Below = Start
        Dim Search As String = ValueOf(Of String)(P, "SearchText")
        Dim Older As List(Of clsOperatorLine) = OperatorLines.Where(Function(L) L.ID < Below AndAlso
            ((L.From = S.Account.UserName AndAlso L.[To] = T.Account.UserName) OrElse (L.From = T.Account.UserName AndAlso L.[To] = S.Account.UserName)) AndAlso
            (Search.Length = 0 OrElse L.Text.IndexOf(Search, StringComparison.OrdinalIgnoreCase) >= 0)).ToList
        Dim Page As List(Of clsOperatorLine) = Older.Skip(Math.Max(0, Older.Count - PageSize)).ToList
        Result &= Block("Lines", String.Concat(Page.Select(Function(L) Block("Line", OperatorLinePayload(L, S, T)))))
        Result &= PayloadOf("IsOtherOperatorLowestLineID", If(Page.Count > 0, Page(0).ID, Below))
        Result &= PayloadOf("IsOtherOperatorLoadedAllLines", Older.Count <= PageSize)
        Push(S, "OperatorChatLines", Result)
        Return Nothing
    End Function

    ' A transfer to an operator, all, a department, a queue of the site or a skill; the chat waits for them and they get its request.
    Private Function Transfer(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return ErrorReply("Only the operator in the chat can transfer it.")
        Dim Target As String = ValueOf(Of String)(P, "Target")
        Dim OfferTo As String
        Dim ToName As String
        Select Case ValueOf(Of String)(P, "Kind")
            Case "Operator"
                Dim T As clsSession = Sessions.FirstOrDefault(Function(X) X.LoggedIn AndAlso X.Connection.ToString = Target)
                If T Is Nothing Then Return ErrorReply("That operator is no longer connected.")
                If T Is S Then Return ErrorReply("The chat is already yours.")
                OfferTo = "op:" & Target
                ToName = T.DisplayName
            Case "All"
                OfferTo = ""
                ToName = "all operators"
            Case "Department"
                If Not Departments.Contains(Target, StringComparer.OrdinalIgnoreCase) Then Return ErrorReply("There is no department " & Target & ".")
                If Not Sessions.Any(Function(X) X.LoggedIn AndAlso X IsNot S AndAlso String.Equals(X.Department, Target, StringComparison.OrdinalIgnoreCase)) Then Return ErrorReply("Nobody of " & Target & " is connected.")
                OfferTo = "dept:" & Target
                ToName = Target
            Case "Skill"
                Dim Skill As String = Nothing
                If Not Skills.TryGetValue(Target, Skill) Then Return ErrorReply("There is no such skill.")
                OfferTo = "skill:" & Target
                ToName = ValueOf(Of String)(Skill, "Name")
            Case "Queue"
                Dim Queue As String = Elements(Element(Sites(C.Visitor.SiteKey), "TransferQueues")).Select(Function(E) E.Value).FirstOrDefault(Function(Q) ValueOf(Of String)(Q, "Number") = Target)
                If Queue Is Nothing Then Return ErrorReply("The site has no such queue.")
                If LiveChats.Values.Where(Function(X) X.State = ChatStates.Waiting AndAlso X.OfferTo = "queue:" & Target).Count >= ValueOf(Of Integer)(Queue, "MaxInQueue") Then Return ErrorReply("The queue is full.")
                OfferTo = "queue:" & Target
                ToName = ValueOf(Of String)(Queue, "Name")
            Case Else
                Return ErrorReply("Unknown kind of transfer.")
        End Select
        AddLine(C, New clsLineState With {.Kind = "transfer", .Text = "Transferred to " & ToName & " by " & S.DisplayName & "."})
        C.LostTo(S) = "transferred"
        C.Owner = Nothing
        C.State = ChatStates.Waiting
        C.WaitingSince = Now
        C.OfferTo = OfferTo
        C.NotOfferedTo = S
        C.IsTransfer = True
        Dim Message As String = ValueOf(Of String)(P, "Message")
        C.TransferMessage = If(Message.Length > 0, Message, S.DisplayName & " transfers the chat with " & C.Visitor.Name & " to you.")
        C.Offered.Clear()
        Publish(C)
        Return ""
    End Function

    Private Function EndChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C IsNot Nothing AndAlso C.Owner Is S AndAlso C.State <> ChatStates.Closed Then CloseLiveChat(C, False, S.DisplayName)
        Return Nothing
    End Function

    Private Function SoftCloseChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = ChatNamed(P)
        If C IsNot Nothing AndAlso C.Owner Is S AndAlso C.State <> ChatStates.Closed Then CloseLiveChat(C, C.State = ChatStates.Chatting, S.DisplayName)
        Return Nothing
    End Function

    ' A monitor stops monitoring; the chat's operator hands it back to the queue; in an operator chat the other is told.
    Private Function LeaveChat(ByVal S As clsSession, ByVal P As String) As String
        If IsOperatorChat(P) Then
            Dim T As clsSession = OtherOperator(P)
            If T IsNot Nothing Then
                Push(T, "Line", PayloadOf("ChatUID", "^" & S.Connection.ToString) & PayloadOf("Dated", Now) & PayloadOf("VisitorName", S.DisplayName) & PayloadOf("IsLeftMessage", True))
            End If
            Return Nothing
        End If
        Dim C As clsChatState = ChatNamed(P)
        If C Is Nothing OrElse Not IsOpen(C) Then Return Nothing
        If C.Monitors.Remove(S) Then
            Publish(C)
        ElseIf C.Owner Is S Then
            AddLine(C, New clsLineState With {.Kind = "left", .Name = S.DisplayName, .ByOperator = True})
            C.NotOfferedTo = S
            Reopen(C)
        End If
        Return Nothing
    End Function

    Private Function MissedChatResponse(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = Nothing
        Dim UID As String = ValueOf(Of String)(P, "ChatUID")
        If Not MissedLiveChats.TryGetValue(UID, C) Then Return Nothing
        Select Case ValueOf(Of String)(P, "Action")
            Case "Started"
                MissedResponders(UID) = S.Account.UserName
            Case "Cancelled"
                MissedResponders.Remove(UID)
            Case "Complete"
                Dim Lines As IEnumerable(Of String) = Elements(Element(P, "Lines")).Select(Function(E) Trim(ValueOf(Of String)(E.Value, "Text") & " " & ValueOf(Of String)(E.Value, "FileURL")))
                ToOutbox("To " & C.Visitor.Name & If(C.PreSurvey.ContainsKey("Email"), " <" & C.PreSurvey("Email") & ">", "") & ": " & String.Join(" / ", Lines))
                MissedLiveChats.Remove(UID)
                MissedResponders.Remove(UID)
                PushAll("MissedChatRemoved", PayloadOf("ChatUID", UID))
                Return Nothing
        End Select
        PushAll("MissedChat", MissedPayload(C))
        Return Nothing
    End Function

    Private Function SiteChatSetting(ByVal SiteKey As String, ByVal Name As String) As String
        Dim Settings As String = Nothing
        Return If(SiteChatSettings.TryGetValue(SiteKey, Settings), ValueOf(Of String)(Settings, Name), "")
    End Function

    ' A server address of the site's settings as the reply element ReplyName, or the refusal.
    Private Function SiteServer(ByVal P As String, ByVal Name As String, ByVal Refusal As String, ByVal ReplyName As String) As String
        Dim Address As String = SiteChatSetting(ValueOf(Of String)(P, "SiteKey"), Name)
        Return If(Address.Length = 0, ErrorReply(Refusal), PayloadOf(ReplyName, Address))
    End Function

    Private Function StartVideoChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsChatState = OwnChat(S, P)
        If C Is Nothing Then Return ErrorReply("The chat is not yours or has ended.")
        Dim Server As String = SiteChatSetting(C.Visitor.SiteKey, "VideoServer")
        If Server.Length = 0 Then Return ErrorReply("Video chat is not set up for this site.")
        Dim URL As String = "https://" & Server & "/room/" & C.ChatUID
        AddLine(C, New clsLineState With {.Kind = "link", .Text = "Join the video chat", .FileURL = URL, .Name = S.DisplayName, .ByOperator = True}, S)
        Return PayloadOf("VideoChatURL", URL)
    End Function

    Private Function CallBackStart(ByVal S As clsSession, ByVal P As String) As String
        Dim SiteKey As String = ValueOf(Of String)(P, "SiteKey")
        Dim Site As String = Nothing
        If Not Sites.TryGetValue(SiteKey, Site) OrElse Not ValueOf(Of Boolean)(Site, "TwilioCallbackEnabled") Then Return ErrorReply("Call back is not set up for this site.")
        Dim Phone As String = ValueOf(Of String)(P, "PhoneNumber")
        If Phone.Trim.Length = 0 Then Return ErrorReply("No telephone number was given.")
        ToOutbox("Call " & Phone & ": " & ValueOf(Of String)(P, "SayText"))
        Dim C As clsChatState = Nothing
        If MissedLiveChats.TryGetValue(ValueOf(Of String)(P, "ChatUID"), C) Then
            MissedResponders(C.ChatUID) = S.Account.UserName
            C.CallbackStarted = True
            PushAll("MissedChat", MissedPayload(C))
        End If
        Return ""
    End Function

#End Region

#Region "Payloads"

    Private Function FullNameOf(ByVal UserName As String) As String
        Dim A As clsAccount = Accounts.FirstOrDefault(Function(X) String.Equals(X.UserName, UserName, StringComparison.OrdinalIgnoreCase))
        Return If(A Is Nothing, UserName, A.FullName)
    End Function

    Private Function SiteNameOf(ByVal SiteKey As String) As String
        Dim Site As String = Nothing
        Return If(Sites.TryGetValue(SiteKey, Site), ValueOf(Of String)(Site, "SiteName"), "")
    End Function

    Private Shared Function LastPage(ByVal V As clsPlayedVisitor) As String
        Return If(V.Pages.Count = 0, "", V.Pages.Last.Value)
    End Function

    Private Shared Function VisitorPayload(ByVal V As clsPlayedVisitor) As String
        Dim X As clsXML = NewPayload()
        X.Append(V.SiteKey, "SiteKey")
        X.Append(V.Number.ToString, "GridKey")
        X.Append(V.Number, "Number")
        X.Append(1, "VisitNumber")
        X.Append(V.Name, "UserName")
        X.Append(V.IP, "IP")
        X.Append(V.Pages.Count, "Pages")
        X.Append(LastPage(V), "LastPage")
        X.Append(V.LastSeen, "LastPageDateTime")
        X.Append(V.SessionStarted, "SessionStarted")
        X.Append(IsOpen(V.Chat), "Chatting")
        X.Append(V.InvitedWith > 0, "Invited")
        Return X.GetXML
    End Function

    Private Shared Function VisitorDetailPayload(ByVal V As clsPlayedVisitor) As String
        Dim X As clsXML = NewPayload()
        X.Append(V.SiteKey, "SiteKey")
        X.Append(V.Number, "VisitNumber")
        X.Append(1, "Visits")
        X.Append(V.SessionStarted, "SessionStarted")
        X.Append(V.IP, "IP")
        X.Append(V.Name, "UserName")
        X.Append(V.Chat IsNot Nothing, "Chatted")
        X.Append(V.InvitedWith > 0, "Invited")
        X.XMLSectionStart("PagesViewed")
        For Each Page As KeyValuePair(Of Date, String) In V.Pages
            X.XMLSectionStart("Page")
            X.Append(Page.Key, "PageTime")
            X.Append(Page.Value, "PageURL")
            X.Append(Page.Value, "PageName")
            X.Append(200, "PageStatus")
            X.XMLSectionEnd("Page")
        Next
        X.XMLSectionEnd("PagesViewed")
        Return X.GetXML & V.Contact
    End Function

    Private Shared Function ChatVisitDetailPayload(ByVal C As clsChatState) As String
        Return PayloadOf("ChatUID", C.ChatUID) & Block("ChatVisitDetail", VisitorDetailPayload(C.Visitor)) & PayloadOf("VisitDetailReceived", True)
    End Function

    Private Shared Function SurveyPayload(ByVal Survey As Dictionary(Of String, String)) As String
        Dim X As clsXML = NewPayload()
        X.XMLSectionStart("Fields")
        For Each F As KeyValuePair(Of String, String) In Survey
            X.XMLSectionStart("Field")
            X.Append(F.Key, "FieldName")
            X.Append(F.Value, "FieldValue")
            X.Append(Globals.ExtractFirstEmailAddress(F.Value) = F.Value AndAlso F.Value.Length > 0, "IsEmail")
            X.XMLSectionEnd("Field")
        Next
        X.XMLSectionEnd("Fields")
        Return X.GetXML
    End Function

    ' The chat as this operator sees it (IsMonitoredByMe, IsChatWasAquired, IsTransferredOut are theirs).
    Private Function LiveChatPayload(ByVal C As clsChatState, ByVal S As clsSession) As String
        Dim X As clsXML = NewPayload()
        X.Append(C.ChatUID, "ChatUID")
        X.Append(C.Visitor.Number, "Connection")
        X.Append(C.Visitor.SiteKey, "SiteKey")
        X.Append(C.RequestedAt, "StartDate")
        X.Append(C.Visitor.Name, "VisitorName")
        X.Append(C.Visitor.Name, "VisitorUsername")
        X.Append(C.Visitor.IP, "IPAddress")
        X.Append(C.Channel, "Channel")
        X.Append(Not Globals.ChannelIsEmptyOrDefault(C.Channel), "IsAsync")
        X.Append(C.Department, "Department")
        X.Append(C.SkillID, "RequiredSkillIDs")
        Dim QueuePosition As Integer = 0
        If C.State = ChatStates.Waiting AndAlso C.OfferTo.StartsWith("queue:") Then QueuePosition = 1 + LiveChats.Values.Where(Function(O) O IsNot C AndAlso O.State = ChatStates.Waiting AndAlso O.OfferTo = C.OfferTo AndAlso O.WaitingSince < C.WaitingSince).Count
        X.Append(QueuePosition, "QueuePosition")
        X.Append(If(C.Owner Is Nothing, 0, C.Owner.Connection), "TalkingToConnection")
        X.Append(If(C.Owner Is Nothing, "", C.Owner.DisplayName), "TalkingToName")
        Dim M As clsSession = C.Monitors.FirstOrDefault
        X.Append(If(M Is Nothing, "", M.DisplayName), "MonitoredBy")
        X.Append(If(M Is Nothing, "", M.DisplayName), "MonitoredByName")
        X.Append(LastPage(C.Visitor), "CurrentPageURL")
        Dim Lost As String = Nothing
        C.LostTo.TryGetValue(S, Lost)
        Dim Y As clsXML = NewPayload()
        Y.Append(IsOpen(C), "IsActive")
        Y.Append(C.State = ChatStates.Closed, "IsClosed")
        Y.Append(C.FinishedByVisitor, "IsFinishedByVisitor")
        Y.Append(C.StartedAt > Date.MinValue, "HasStartedChatting")
        Y.Append(C.Monitors.Contains(S), "IsMonitoredByMe")
        Y.Append(Lost = "acquired", "IsChatWasAquired")
        Y.Append(Lost = "transferred", "IsTransferredOut")
        If C.StartedAt > Date.MinValue Then Y.Append(C.StartedAt, "DateStarted")
        If C.FinishedAt > Date.MinValue Then Y.Append(C.FinishedAt, "DateFinished")
        Y.Append(C.Visitor.IP, "IPAddress")
        Y.Append(C.Visitor.Name, "Username")
        Y.Append(If(C.PreSurvey.ContainsKey("Email"), C.PreSurvey("Email"), ""), "EmailAddress")
        Y.Append(C.Translation, "Translation")
        Y.XMLSectionStart("Tags")
        For Each Tag As String In C.Tags
            Y.Append(Tag, "Tag")
        Next
        Y.XMLSectionEnd("Tags")
        ' The wrap-up is only for the operator who has (or had) the chat.
        Dim WrapUp As String = Element(If(SiteChatSettings.ContainsKey(C.Visitor.SiteKey), SiteChatSettings(C.Visitor.SiteKey), ""), "WrapUp")
        Return X.GetXML & Block("Chat", Y.GetXML & If(WrapUp Is Nothing OrElse C.LastOwner IsNot S, "", Block("WrapUp", WrapUp)) &
                                       Block("PreChatSurvey", SurveyPayload(C.PreSurvey)) & Block("PostChatSurvey", SurveyPayload(C.PostSurvey)))
    End Function

    Private Shared Function LiveLinePayload(ByVal C As clsChatState, ByVal L As clsLineState) As String
        Dim X As clsXML = NewPayload()
        X.Append(C.ChatUID, "ChatUID")
        X.Append(L.ID, "LineID")
        X.Append(L.Dated, "Dated")
        X.Append(L.Text, "Text")
        X.Append(L.ByOperator, "IsOperator")
        X.Append(If(L.ByOperator, L.Name, ""), "OperatorName")
        X.Append(If(L.ByOperator, "", L.Name), "VisitorName")
        X.Append(L.Kind = "server", "IsServerMessage")
        X.Append(L.Kind = "transfer", "IsTransferLine")
        X.Append(L.Kind = "finish", "IsFinish")
        X.Append(L.Kind = "link", "IsLink")
        X.Append(L.Kind = "left", "IsLeftMessage")
        X.Append(L.FileURL, "FileURL")
        X.Append(L.Whispered, "Whispered")
        Return X.GetXML
    End Function

    ' An operator line as Viewer sees it in their chat with Other: their own lines are "operator" lines, Other's like a visitor's.
    Private Shared Function OperatorLinePayload(ByVal L As clsOperatorLine, ByVal Viewer As clsSession, ByVal Other As clsSession) As String
        Dim Mine As Boolean = String.Equals(L.From, Viewer.Account.UserName, StringComparison.OrdinalIgnoreCase)
        Dim X As clsXML = NewPayload()
        X.Append("^" & Other.Connection.ToString, "ChatUID")
        X.Append(L.ID, "LineID")
        X.Append(L.Dated, "Dated")
        X.Append(L.Text, "Text")
        X.Append(Mine, "IsOperator")
        X.Append(If(Mine, L.FromName, ""), "OperatorName")
        X.Append(If(Mine, "", L.FromName), "VisitorName")
        Return X.GetXML
    End Function

    Private Shared Function RequestPayload(ByVal C As clsChatState) As String
        Dim X As clsXML = NewPayload()
        X.Append(C.ChatUID, "ChatUID")
        X.Append(C.Visitor.Number, "Connection")
        X.Append(C.Visitor.Name, "VisitorName")
        X.Append(C.Visitor.SiteKey, "SiteKey")
        X.Append(C.Department, "Department")
        X.Append(C.IsTransfer, "IsTransfer")
        X.Append(If(C.IsTransfer, C.TransferMessage, ""), "TransferMessage")
        X.Append(False, "IsAutoAccept")
        Return X.GetXML
    End Function

    Private Shared Function NotificationPayload(ByVal PopupType As clsEventNotification.ePopupType, ByVal Link As String, ByVal Value As String, ByVal Value2 As String, ByVal Value3 As String) As String
        Dim X As clsXML = NewPayload()
        X.Append(CInt(PopupType), "PopupType")
        X.Append(Link, "Link")
        X.Append(Value, "Value")
        X.Append(Value2, "Value2")
        X.Append(Value3, "Value3")
        Return X.GetXML
    End Function

    Private Function MissedPayload(ByVal C As clsChatState) As String
        Dim Responder As String = Nothing
        MissedResponders.TryGetValue(C.ChatUID, Responder)
        Dim VisitorLines As List(Of clsLineState) = C.Lines.Where(Function(L) Not L.ByOperator AndAlso L.Kind = "").ToList
        Dim X As clsXML = NewPayload()
        X.Append(C.ChatUID, "ChatUID")
        X.Append(C.Visitor.SiteKey, "SiteKey")
        X.Append(C.RequestedAt, "Dated")
        X.Append(C.Visitor.Name, "VisitorName")
        X.Append(If(C.PreSurvey.ContainsKey("Email"), C.PreSurvey("Email"), ""), "EmailAddress")
        X.Append(If(C.PreSurvey.ContainsKey("Phone"), C.PreSurvey("Phone"), ""), "PhoneNumber")
        X.Append(C.Department, "Department")
        X.Append(String.Join(" ", VisitorLines.Select(Function(L) L.Text)), "MessageDigest")
        X.Append(Responder IsNot Nothing, "ResponseStarted")
        X.Append(If(Responder, ""), "ResponseStartedBy")
        X.Append(C.CallbackStarted, "CallbackStarted")
        X.XMLSectionStart("PreviousChat")
        X.Append(C.ChatUID, "ChatUID")
        X.Append(C.Visitor.Name, "VisitorName")
        X.Append(C.RequestedAt, "StartDate")
        X.Append(C.FinishedAt, "EndDate")
        X.Append(True, "Missed")
        X.Append(True, "MissedChat")
        X.Append(C.Department, "TakenByDept")
        X.XMLSectionEnd("PreviousChat")
        Return X.GetXML & Block("Lines", String.Concat(VisitorLines.Select(Function(L) Block("Line", LiveLinePayload(C, L)))))
    End Function

#End Region
End Class
