' Stand-in for the chat server, which can't be had here: previous chats and search, tickets and transcripts, canned responses, documents (also over HTTP), visit lists (also as a web service), day and month totals, reports, news, operator options, server status and log.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports WhosOnClientCore
Imports WhosOnClientCore.clsServer

Partial Public Class clsChatServer
    Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private Const MaxDocumentBytes As Integer = 10000000
    Private Const MyCannedRootID As String = "9999"

    ''' <summary>A closed chat, kept as a previous chat.</summary>
    Private Class clsArchivedChat
        Public SiteKey As String = ""
        Public ChatUID As String = ""
        ''' <summary>clsPreviousChat fields by element name, with the visitor's Username, EmailAddress and IPAddress and the Notes.</summary>
        Public Summary As String = ""
        ''' <summary>&lt;Line&gt; elements of clsChatLine fields.</summary>
        Public Lines As String = ""

        Public Function Value(Of T)(ByVal Name As String) As T
            Return ValueOf(Of T)(Summary, Name)
        End Function
    End Class

    ''' <summary>A canned response (raw payload of clsCannedResponse fields) and the user it belongs to ("" = everyone's).</summary>
    Private Class clsCannedRecord
        Public Owner As String = ""
        Public Payload As String = ""
    End Class

    Private Class clsStoredDocument
        ''' <summary>clsUserUploadedFile fields by element name, URL excepted (it carries the port).</summary>
        Public Info As String = ""
        Public Owner As String = ""
        Public Contents As Byte() = {}
        Public SingleUse As Boolean
        ''' <summary>A single-use file a visitor has fetched: it is gone for visitors, not for operators.</summary>
        Public Used As Boolean
    End Class

    Private ReadOnly ArchivedChats As New Dictionary(Of String, clsArchivedChat)
    Private ReadOnly CannedRecords As New List(Of clsCannedRecord)
    Private ReadOnly StoredDocuments As New Dictionary(Of String, clsStoredDocument)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Visits as raw payloads: clsVisitList fields, their Pages and FormVariables.</summary>
    Private ReadOnly VisitRecords As New List(Of String)
    ''' <summary>Report definitions as raw payloads: clsUserReport fields and the Source the results are counted by.</summary>
    Private ReadOnly ReportRecords As New List(Of String)
    Private NewsFeedXML As String = ""
    Private ServerStatusData As String = ""
    Private ReadOnly ServerLogLines As New List(Of String)
    ''' <summary>Sessions that asked for the log and get each new line.</summary>
    Private ReadOnly LogListeners As New HashSet(Of clsSession)
    ''' <summary>Tokens of the visit-list web service, one per logged-in session.</summary>
    Private ReadOnly WebServiceTokens As New Dictionary(Of String, clsSession)
    Private ReadOnly StartedAt As Date = Now
    Private PeakUsers As Integer
    Private TicketCount As Integer

    Private Sub RegisterHistoryCommands()
        Dim History As String = ShiftedToToday(If(Element(Data, "History"), ""))
        For Each E As KeyValuePair(Of String, String) In Elements(Element(History, "PreviousChats"))
            StoreChat(ValueOf(Of String)(E.Value, "SiteKey"), ValueOf(Of String)(E.Value, "ChatUID"), Stripped(E.Value, "SiteKey", "ChatUID", "Lines"), If(Element(E.Value, "Lines"), ""))
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(History, "CannedResponses"))
            CannedRecords.Add(New clsCannedRecord With {.Owner = ValueOf(Of String)(E.Value, "Owner"), .Payload = Stripped(E.Value, "Owner")})
        Next
        For Each E As KeyValuePair(Of String, String) In Elements(Element(History, "Documents"))
            Dim D As New clsStoredDocument With {.Owner = ValueOf(Of String)(E.Value, "Owner"), .SingleUse = ValueOf(Of Boolean)(E.Value, "SingleUse"),
                .Contents = Encoding.UTF8.GetBytes(ValueOf(Of String)(E.Value, "Text"))}
            D.Info = Replaced(Stripped(E.Value, "Owner", "SingleUse", "Text"), "Size", D.Contents.Length)
            StoredDocuments(ValueOf(Of String)(E.Value, "HashedFileName")) = D
        Next
        VisitRecords.AddRange(Elements(Element(History, "SiteVisits")).Select(Function(E) E.Value))
        ReportRecords.AddRange(Elements(Element(History, "Reports")).Select(Function(E) E.Value))
        NewsFeedXML = If(Element(History, "News"), "")
        ServerStatusData = If(Element(History, "ServerStatus"), "")
        LogEvent("Chat server started.")

        Commands("PreviousChats") = AddressOf PreviousChats
        Commands("VisitorChats") = AddressOf VisitorChats
        Commands("PreviousChat") = AddressOf PreviousChat
        Commands("ChatSearch") = AddressOf ChatSearch
        Commands("DeleteChats") = AddressOf DeleteChats
        Commands("Ticket") = AddressOf Ticket
        Commands("PreviousChatTranscript") = AddressOf PreviousChatTranscript
        Commands("CannedResponses") = Function(S, P) CannedPayload(S)
        Commands("CannedResponseAdd") = AddressOf CannedResponseAdd
        Commands("CannedResponseUpdate") = AddressOf CannedResponseUpdate
        Commands("CannedResponseDelete") = AddressOf CannedResponseDelete
        Commands("DocumentSave") = AddressOf DocumentSave
        Commands("DocumentInfo") = Function(S, P) DocumentAnswer(P, False)
        Commands("DocumentGet") = Function(S, P) DocumentAnswer(P, True)
        Commands("DocumentDelete") = AddressOf DocumentDelete
        Commands("DocumentPin") = AddressOf DocumentPin
        Commands("DaySummary") = AddressOf DaySummary
        Commands("MonthSummary") = AddressOf MonthSummary
        Commands("VisitList") = AddressOf VisitList
        Commands("VisitListDetail") = AddressOf VisitListDetail
        Commands("ReportResults") = AddressOf ReportResults
        Commands("News") = Function(S, P) NewsFeedXML
        Commands("OperatorOptions") = AddressOf OperatorOptions
        Commands("ServerStatus") = Function(S, P) If(IsServerAdmin(S), ServerStatusPayload(), ErrorReply(NotServerAdmin))
        Commands("ServerLog") = AddressOf ServerLog
        Commands("SuperAdmin") = AddressOf SuperAdmin
        ReadySteps.Add(AddressOf HistoryReady)
        SessionEndSteps.Add(AddressOf HistorySessionEnd)
    End Sub

    ' The seed data is written as of its SeedDay; every date in it moves by the days since, so the data is always recent.
    Private Shared Function ShiftedToToday(ByVal History As String) As String
        Dim SeedDay As Date = ValueOf(Of Date)(History, "SeedDay")
        If SeedDay = Date.MinValue Then Return History
        Dim Days As Integer = CInt((Date.Today - SeedDay.Date).TotalDays)
        Return Regex.Replace(History, ">(\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2})<",
            Function(M) ">" & Date.ParseExact(M.Groups(1).Value, DateFormat, CultureInfo.InvariantCulture).AddDays(Days).ToString(DateFormat, CultureInfo.InvariantCulture) & "<")
    End Function

    ''' <summary>The payload with element Name set to Value (moved to the end).</summary>
    Private Shared Function Replaced(ByVal Payload As String, ByVal Name As String, ByVal Value As Object) As String
        Return Stripped(Payload, Name) & PayloadOf(Name, Value)
    End Function

    ''' <summary>The payload without the top-level elements of these names.</summary>
    Private Shared Function Stripped(ByVal Payload As String, ByVal ParamArray Names() As String) As String
        Return String.Concat(Elements(Payload).Where(Function(E) Not Names.Contains(E.Key, StringComparer.OrdinalIgnoreCase)).Select(Function(E) Block(E.Key, E.Value)))
    End Function

    Private Shared Function InDays(ByVal D As Date, ByVal FromDay As Date, ByVal ToDay As Date) As Boolean
        Return D.Date >= FromDay.Date AndAlso D.Date <= ToDay.Date
    End Function

    ''' <summary>Adds a line to the server log ("yyyy-MM-ddTHH:mm:ss text", as the client's log view reads it) and sends it to the sessions watching.</summary>
    Friend Sub LogEvent(ByVal Text As String)
        SyncLock StateLock
            Dim Line As String = Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & " " & Text
            ServerLogLines.Add(Line)
            If ServerLogLines.Count > 500 Then ServerLogLines.RemoveAt(0)
            For Each S As clsSession In LogListeners
                Push(S, "ServerLog", PayloadOf("Text", Line))
            Next
        End SyncLock
    End Sub

    Private Sub HistoryReady(ByVal S As clsSession)
        PeakUsers = Math.Max(PeakUsers, Sessions.Where(Function(X) X.LoggedIn).Count)
        LogEvent(S.Account.UserName & " logged in.")
        Dim Token As String = Guid.NewGuid.ToString("N")
        WebServiceTokens(Token) = S
        Push(S, "Documents", String.Concat(StoredDocuments.Select(Function(D) Block("Document", DocumentPayload(D.Key, D.Value)))))
        Push(S, "Reports", If(S.Account.HasRight("CanViewReports"), String.Concat(ReportRecords.Select(Function(R) Block("UserReport", Stripped(R, "Source")))), ""))
        Push(S, "WebServices", PayloadOf("VisitListURL", "http://" & Listener.LocalEndpoint.ToString & "/visitlist.aspx?token=" & Token))
        ' Last, so the client knows the login's data is all in when they arrive.
        Push(S, "CannedResponses", CannedPayload(S))
    End Sub

    Private Sub HistorySessionEnd(ByVal S As clsSession)
        LogListeners.Remove(S)
        For Each Token As String In WebServiceTokens.Where(Function(T) T.Value Is S).Select(Function(T) T.Key).ToList
            WebServiceTokens.Remove(Token)
        Next
        LogEvent(S.Account.UserName & " logged out.")
    End Sub

#Region "Previous chats"

    ''' <summary>
    ''' Keeps a closed chat as a previous chat and tells every operator (push PreviousChat); the chats side calls it when a
    ''' chat closes. Summary: clsPreviousChat fields by element name (StartDate, EndDate, VisitorName, TakenByUser,
    ''' TakenByDept, WaitedForSeconds, ChattedForSeconds, Missed, Rating, Tags…), and the visitor's Username, EmailAddress
    ''' and IPAddress (a visitor's earlier chats are found by them) and Notes. Lines: &lt;Line&gt; elements of clsChatLine
    ''' fields (Dated, Text, IsOperator, OperatorName, VisitorName…). A chat archived again replaces its record.
    ''' </summary>
    Public Sub ArchiveChat(ByVal SiteKey As String, ByVal ChatUID As String, ByVal Summary As String, ByVal Lines As String)
        SyncLock StateLock
            PushAll("PreviousChat", ChatSummary(StoreChat(SiteKey, ChatUID, If(Summary, ""), If(Lines, ""))))
        End SyncLock
    End Sub

    Private Function StoreChat(ByVal SiteKey As String, ByVal ChatUID As String, ByVal Summary As String, ByVal Lines As String) As clsArchivedChat
        Dim C As New clsArchivedChat With {.SiteKey = SiteKey, .ChatUID = ChatUID, .Summary = Summary, .Lines = Lines}
        ArchivedChats(ChatUID) = C
        Return C
    End Function

    Private Shared Function ChatSummary(ByVal C As clsArchivedChat) As String
        Return PayloadOf("SiteKey", C.SiteKey) & PayloadOf("ChatUID", C.ChatUID) & C.Summary
    End Function

    Private Function ChatsOfSite(ByVal SiteKey As String) As IEnumerable(Of clsArchivedChat)
        Return ArchivedChats.Values.Where(Function(C) C.SiteKey = SiteKey).OrderBy(Function(C) C.Value(Of Date)("StartDate"))
    End Function

    Private Function FindChat(ByVal P As String) As clsArchivedChat
        Dim C As clsArchivedChat = Nothing
        If ArchivedChats.TryGetValue(ValueOf(Of String)(P, "ChatUID"), C) AndAlso C.SiteKey = ValueOf(Of String)(P, "SiteKey") Then Return C
        Return Nothing
    End Function

    Private Function PreviousChats(ByVal S As clsSession, ByVal P As String) As String
        Dim Day As Date = ValueOf(Of Date)(P, "Date")
        Return String.Concat(ChatsOfSite(ValueOf(Of String)(P, "SiteKey")).Where(Function(C) InDays(C.Value(Of Date)("StartDate"), Day, Day)).Select(Function(C) Block("Chat", ChatSummary(C))))
    End Function

    ' A visitor's earlier chats on the site: by user name or e-mail address; by IP address alone only a possible one.
    Private Function VisitorChats(ByVal S As clsSession, ByVal P As String) As String
        Dim Result As New StringBuilder
        For Each C As clsArchivedChat In ChatsOfSite(ValueOf(Of String)(P, "SiteKey")).Reverse
            If C.ChatUID = ValueOf(Of String)(P, "ChatUID") Then Continue For
            Dim Same As Boolean = {"Username", "EmailAddress"}.Any(Function(N) ValueOf(Of String)(P, N).Length > 0 AndAlso String.Equals(C.Value(Of String)(N), ValueOf(Of String)(P, N), StringComparison.OrdinalIgnoreCase))
            Dim SameIP As Boolean = ValueOf(Of String)(P, "IPAddress").Length > 0 AndAlso C.Value(Of String)("IPAddress") = ValueOf(Of String)(P, "IPAddress")
            If Same OrElse SameIP Then Result.Append(Block("Chat", ChatSummary(C) & PayloadOf("PossiblePreviousChat", Not Same)))
        Next
        Return Result.ToString
    End Function

    ' The summary, the chat's own fields (as clsChat) and its lines.
    Private Function PreviousChat(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsArchivedChat = FindChat(P)
        If C Is Nothing Then Return ErrorReply("That chat no longer exists.")
        Dim X As clsXML = NewPayload()
        For Each Name As String In {"Username", "EmailAddress", "IPAddress", "Language", "Notes"}
            X.Append(C.Value(Of String)(Name), Name)
        Next
        X.Append(C.Value(Of Date)("StartDate"), "DateStarted")
        X.Append(C.Value(Of Date)("EndDate"), "DateFinished")
        X.Append(Not C.Value(Of Boolean)("Missed"), "HasStartedChatting")
        X.Append(C.Value(Of Integer)("SentimentScore"), "SentimentScore")
        X.Append(True, "IsClosed")
        Return ChatSummary(C) & Block("Chat", X.GetXML & Block("Tags", If(Element(C.Summary, "Tags"), ""))) & Block("Lines", C.Lines)
    End Function

    ' Chats of the site started in the period (whole days) in which every word of the term occurs somewhere.
    Private Function ChatSearch(ByVal S As clsSession, ByVal P As String) As String
        Dim Words() As String = ValueOf(Of String)(P, "SearchTerm").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim FromDay As Date = ValueOf(Of Date)(P, "FromDate")
        Dim ToDay As Date = ValueOf(Of Date)(P, "ToDate")
        If Words.Length = 0 Then Return ErrorReply("Enter something to search for.")
        If ToDay.Date < FromDay.Date Then Return ErrorReply("The search period ends before it starts.")
        Dim Result As New StringBuilder
        For Each C As clsArchivedChat In ChatsOfSite(ValueOf(Of String)(P, "SiteKey"))
            If Not InDays(C.Value(Of Date)("StartDate"), FromDay, ToDay) Then Continue For
            Dim Text As String = String.Join(vbLf, {"VisitorName", "TakenByUser", "ContactName", "ContactEmail", "MessageText", "Notes"}.Select(Function(N) C.Value(Of String)(N)).
                Concat(Elements(C.Lines).Select(Function(L) ValueOf(Of String)(L.Value, "Text"))))
            If Words.All(Function(W) Text.IndexOf(W, StringComparison.OrdinalIgnoreCase) >= 0) Then Result.Append(Block("Chat", ChatSummary(C)))
        Next
        Return Result.ToString
    End Function

    Private Function DeleteChats(ByVal S As clsSession, ByVal P As String) As String
        If Not S.Account.HasRight("Admin") Then
            Push(S, "ErrorMessage", PayloadOf("Text", "Only an administrator may delete chats."))
            Return Nothing
        End If
        Dim SiteKey As String = ValueOf(Of String)(P, "SiteKey")
        Dim Deleted As List(Of String) = clsPreviousChat.SplitNames(ValueOf(Of String)(P, "ChatUIDs")).
            Where(Function(UID) ArchivedChats.ContainsKey(UID) AndAlso ArchivedChats(UID).SiteKey = SiteKey).ToList
        If Deleted.Count = 0 Then Return Nothing
        For Each UID As String In Deleted
            ArchivedChats.Remove(UID)
        Next
        PushAll("ChatsDeleted", PayloadOf("ChatUIDs", String.Join(",", Deleted)))
        LogEvent(S.Account.UserName & " deleted chat " & String.Join(", ", Deleted) & ".")
        Return Nothing
    End Function

    ' A ticket takes the contact details and notes into the chat's record, which every operator then gets again; a live
    ' chat (ChatServer.Chats.vb) keeps them for the record it gets when it is archived.
    Private Function Ticket(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsArchivedChat = FindChat(P)
        Dim Live As clsChatState = If(C Is Nothing, ChatNamed(P), Nothing)
        If Live IsNot Nothing AndAlso Live.Visitor.SiteKey = ValueOf(Of String)(P, "SiteKey") Then C = New clsArchivedChat With {.SiteKey = Live.Visitor.SiteKey, .ChatUID = Live.ChatUID, .Summary = Live.Ticket}
        Dim Site As String = Nothing
        Dim Refusal As String = ""
        If C Is Nothing Then
            Refusal = "That chat no longer exists."
        ElseIf Not Sites.TryGetValue(C.SiteKey, Site) OrElse Not ValueOf(Of Boolean)(Site, "TicketingActive") Then
            Refusal = "Tickets are not enabled for this site."
        ElseIf ValueOf(Of String)(Element(P, "Ticket"), "Subject").Trim.Length = 0 Then
            Refusal = "A ticket needs a subject."
        End If
        If Refusal.Length > 0 Then
            Push(S, "ErrorMessage", PayloadOf("Text", Refusal))
            Return Nothing
        End If
        For Each Name As String In {"ContactName", "ContactEmail", "ContactTelephone", "ContactCompany", "ContactCountry", "Notes"}
            C.Summary = Replaced(C.Summary, Name, ValueOf(Of String)(P, Name))
        Next
        TicketCount += 1
        If Live IsNot Nothing Then Live.Ticket = C.Summary Else PushAll("PreviousChat", ChatSummary(C))
        Push(S, "Message", PayloadOf("Text", "Ticket " & TicketCount.ToString & " raised: " & ValueOf(Of String)(Element(P, "Ticket"), "Subject")))
        LogEvent(S.Account.UserName & " raised ticket " & TicketCount.ToString & " for chat " & C.ChatUID & ".")
        Return Nothing
    End Function

    ' The stand-in sends no mail or text: a checked address puts it in the outbox, as a live chat's transcript.
    Private Function PreviousChatTranscript(ByVal S As clsSession, ByVal P As String) As String
        Dim C As clsArchivedChat = FindChat(P)
        Dim SendTo As String = ValueOf(Of String)(P, "To").Trim
        Dim AsSMS As Boolean = ValueOf(Of Boolean)(P, "AsSMS")
        Dim Refusal As String = ""
        If C Is Nothing Then
            Refusal = "That chat no longer exists."
        ElseIf AsSMS AndAlso Not Regex.IsMatch(SendTo, "^\+?[0-9 ]{5,}$") Then
            Refusal = "'" & SendTo & "' is not a phone number."
        ElseIf Not AsSMS AndAlso Globals.ExtractFirstEmailAddress(SendTo).Length = 0 Then
            Refusal = "'" & SendTo & "' is not an e-mail address."
        End If
        If Refusal.Length > 0 Then
            Push(S, "ErrorMessage", PayloadOf("Text", Refusal))
            Return Nothing
        End If
        TranscriptToOutbox(P, SendTo, Elements(C.Lines).Count)
        LogEvent(S.Account.UserName & " sent the transcript of chat " & C.ChatUID & " to " & SendTo & ".")
        Return Nothing
    End Function

#End Region

#Region "Canned responses"

    ' Everyone's responses, the operator's own and the folder those hang under, which every operator has.
    Private Function CannedPayload(ByVal S As clsSession) As String
        Dim MyRoot As clsXML = NewPayload()
        MyRoot.Append(MyCannedRootID, "ID")
        MyRoot.Append("My Responses", "Subject")
        MyRoot.Append(True, "IsRoot")
        MyRoot.Append(True, "IsMyCanned")
        Return Block("CannedResponse", MyRoot.GetXML) & String.Concat(CannedRecords.Where(Function(R) R.Owner.Length = 0 OrElse R.Owner = S.Account.UserName).Select(Function(R) Block("CannedResponse", R.Payload)))
    End Function

    ' The response the operator may change: "" with R set, or why not.
    Private Function CannedRefusal(ByVal S As clsSession, ByVal P As String, ByRef R As clsCannedRecord) As String
        Dim ID As String = ValueOf(Of String)(P, "ID")
        R = CannedRecords.FirstOrDefault(Function(X) ValueOf(Of String)(X.Payload, "ID") = ID)
        If R Is Nothing Then Return "That canned response no longer exists."
        If R.Owner.Length = 0 AndAlso Not S.Account.HasRight("CanEditGlobalCannedResponses") Then Return "You may not change the shared canned responses."
        If R.Owner.Length > 0 AndAlso R.Owner <> S.Account.UserName Then Return "That canned response is someone else's."
        Return ""
    End Function

    Private Shared Function CannedFields(ByVal Payload As String, ByVal P As String) As String
        For Each Name As String In {"Subject", "Response", "Keywords", "SiteKeys", "Attachments"}
            Payload = Replaced(Payload, Name, ValueOf(Of String)(P, Name))
        Next
        Return Payload
    End Function

    Private Function CannedResponseAdd(ByVal S As clsSession, ByVal P As String) As String
        If Not S.Account.HasRight("CanEditMyCannedResponses") Then Return ErrorReply("You may not add canned responses.")
        If ValueOf(Of String)(P, "Subject").Trim.Length = 0 Then Return ErrorReply("A canned response needs a subject.")
        Dim ID As Integer = CannedRecords.Select(Function(R) ValueOf(Of Integer)(R.Payload, "ID")).Where(Function(N) N.ToString <> MyCannedRootID).DefaultIfEmpty(0).Max + 1
        ' An editor of the shared responses may add to the shared folder the editor chose; otherwise the response is the operator's own.
        Dim ParentID As String = ValueOf(Of String)(P, "ParentID")
        Dim IsShared As Boolean = ParentID.Length > 0 AndAlso ParentID <> MyCannedRootID AndAlso S.Account.HasRight("CanEditGlobalCannedResponses")
        Dim Fields As String = PayloadOf("ID", ID.ToString) & PayloadOf("ParentID", If(IsShared, ParentID, MyCannedRootID)) & PayloadOf("IsMyCanned", Not IsShared)
        CannedRecords.Add(New clsCannedRecord With {.Owner = If(IsShared, "", S.Account.UserName), .Payload = CannedFields(Fields, P)})
        Return Fields
    End Function

    Private Function CannedResponseUpdate(ByVal S As clsSession, ByVal P As String) As String
        Dim R As clsCannedRecord = Nothing
        Dim Refused As String = CannedRefusal(S, P, R)
        If Refused.Length > 0 Then Return ErrorReply(Refused)
        R.Payload = CannedFields(R.Payload, P)
        Return ""
    End Function

    Private Function CannedResponseDelete(ByVal S As clsSession, ByVal P As String) As String
        Dim R As clsCannedRecord = Nothing
        Dim Refused As String = CannedRefusal(S, P, R)
        If Refused.Length > 0 Then Return ErrorReply(Refused)
        CannedRecords.Remove(R)
        Return ""
    End Function

#End Region

#Region "Documents"

    Private Function DocumentURL(ByVal Hash As String) As String
        Return "http://" & Listener.LocalEndpoint.ToString & "/document.aspx?f=" & Hash
    End Function

    Private Function DocumentPayload(ByVal Hash As String, ByVal D As clsStoredDocument) As String
        Return D.Info & PayloadOf("URL", DocumentURL(Hash))
    End Function

    ' The document a fetch may have: Nothing when unknown, or single-use and used when a visitor asks. A visitor's fetch uses it up.
    Private Function FetchDocument(ByVal Hash As String, ByVal IsOperator As Boolean, ByVal Fetch As Boolean) As clsStoredDocument
        Dim D As clsStoredDocument = Nothing
        If Not StoredDocuments.TryGetValue(Hash, D) OrElse (D.Used AndAlso Not IsOperator) Then Return Nothing
        If Fetch AndAlso D.SingleUse AndAlso Not IsOperator Then D.Used = True
        Return D
    End Function

    Private Function DocumentSave(ByVal S As clsSession, ByVal P As String) As String
        Dim Contents() As Byte
        Try
            Contents = Convert.FromBase64String(ValueOf(Of String)(P, "Data"))
        Catch ex As FormatException
            Return ErrorReply("The file did not arrive whole.")
        End Try
        Dim Name As String = ValueOf(Of String)(P, "FileName").Trim
        If Name.Length = 0 Then Return ErrorReply("The file has no name.")
        If Contents.Length > MaxDocumentBytes Then Return ErrorReply("The file is too large; 10 MB at most.")
        Dim Hash As String = StoreDocument(Name, Contents, ValueOf(Of String)(P, "SiteKey"), S.Account.UserName, "", ValueOf(Of Boolean)(P, "SingleUse"))
        Return DocumentPayload(Hash, StoredDocuments(Hash))
    End Function

    ''' <summary>Keeps a file an operator uploaded (UserName) or a visitor sent into a chat (VisitorName) as a document; its hashed name.</summary>
    Private Function StoreDocument(ByVal Name As String, ByVal Contents() As Byte, ByVal SiteKey As String, ByVal UserName As String, ByVal VisitorName As String, ByVal SingleUse As Boolean) As String
        Dim Hash As String = Guid.NewGuid.ToString("N")
        Dim X As clsXML = NewPayload()
        X.Append(Name, "FileName")
        X.Append(Hash, "HashedFileName")
        X.Append(IO.Path.GetExtension(Name).TrimStart("."c).ToLowerInvariant, "Extension")
        X.Append(CInt(Val(SiteKey)), "SiteKey")
        X.Append(Contents.Length, "Size")
        X.Append(Now, "Dated")
        X.Append(UserName, "UploadedByUser")
        X.Append(VisitorName.Length > 0, "UploadedByVisitor")
        X.Append(VisitorName, "UploadedByVisitorName")
        X.Append(False, "Pinned")
        StoredDocuments(Hash) = New clsStoredDocument With {.Info = X.GetXML, .Owner = UserName, .Contents = Contents, .SingleUse = SingleUse}
        LogEvent(If(UserName.Length > 0, UserName, VisitorName) & " uploaded " & Name & ".")
        Return Hash
    End Function

    Private Function DocumentAnswer(ByVal P As String, ByVal Fetch As Boolean) As String
        Dim Hash As String = ValueOf(Of String)(P, "HashedFileName")
        Dim D As clsStoredDocument = FetchDocument(Hash, ValueOf(Of Boolean)(P, "IsOperator"), Fetch)
        If D Is Nothing Then Return ErrorReply("The file has expired or does not exist.")
        Return DocumentPayload(Hash, D) & If(Fetch, PayloadOf("Data", Convert.ToBase64String(D.Contents)), "")
    End Function

    Private Function DocumentDelete(ByVal S As clsSession, ByVal P As String) As String
        Dim Hash As String = ValueOf(Of String)(P, "HashedFileName")
        Dim D As clsStoredDocument = Nothing
        If Not StoredDocuments.TryGetValue(Hash, D) Then Return ErrorReply("The file does not exist.")
        If D.Owner <> S.Account.UserName AndAlso Not S.Account.HasRight("Admin") Then Return ErrorReply("Only who uploaded the file or an administrator may delete it.")
        StoredDocuments.Remove(Hash)
        LogEvent(S.Account.UserName & " deleted " & ValueOf(Of String)(D.Info, "FileName") & ".")
        Return ""
    End Function

    Private Function DocumentPin(ByVal S As clsSession, ByVal P As String) As String
        Dim Hash As String = ValueOf(Of String)(P, "HashedFileName")
        Dim D As clsStoredDocument = Nothing
        If Not StoredDocuments.TryGetValue(Hash, D) Then Return ErrorReply("The file does not exist.")
        D.Info = Replaced(D.Info, "Pinned", ValueOf(Of Boolean)(P, "Pinned"))
        Return DocumentPayload(Hash, D)
    End Function

    ''' <summary>
    ''' The web pages on the server's port (called by the sign-in page server with the request's target): a document,
    ''' /document.aspx?f=HASH[&amp;isop=true], and the visit-list web service, /visitlist.aspx?token=…&amp;sitekey=…&amp;date=yyyy-MM-dd,
    ''' which answers as the VisitList message. False for any other address.
    ''' </summary>
    Private Function ServeHistoryPage(ByVal S As clsSession, ByVal Target As String) As Boolean
        Dim Q As Integer = Target.IndexOf("?"c)
        Dim Page As String = If(Q < 0, Target, Target.Substring(0, Q)).ToLowerInvariant
        If Page <> "/document.aspx" AndAlso Page <> "/visitlist.aspx" Then Return False
        Dim Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Pair As String In If(Q < 0, "", Target.Substring(Q + 1)).Split("&"c)
            Dim Eq As Integer = Pair.IndexOf("="c)
            If Eq > 0 Then Query(Uri.UnescapeDataString(Pair.Substring(0, Eq))) = Uri.UnescapeDataString(Pair.Substring(Eq + 1).Replace("+", " "))
        Next
        Dim Value = Function(Name As String) If(Query.ContainsKey(Name), Query(Name), "")
        Dim Status As String = "200 OK"
        Dim ContentType As String = "application/octet-stream"
        Dim Body() As Byte = Nothing
        SyncLock StateLock
            If Page = "/document.aspx" Then
                Dim D As clsStoredDocument = FetchDocument(Value("f"), Value("isop") = "true", True)
                Body = If(D Is Nothing, Nothing, D.Contents)
                If D Is Nothing Then Status = "404 Not Found"
            Else
                Dim Session As clsSession = Nothing
                Dim Day As Date
                If Not WebServiceTokens.TryGetValue(Value("token"), Session) OrElse Not Session.Account.HasRight("CanViewReports") Then
                    Status = "403 Forbidden"
                ElseIf Not Date.TryParseExact(Value("date"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, Day) Then
                    Status = "400 Bad Request"
                Else
                    ContentType = "text/xml; charset=utf-8"
                    Body = Encoding.UTF8.GetBytes(VisitListPayload(Value("sitekey"), Day))
                End If
            End If
        End SyncLock
        If Body Is Nothing Then
            ContentType = "text/plain"
            Body = Encoding.ASCII.GetBytes(Status)
        End If
        Dim Head() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf & "Content-Type: " & ContentType & vbCrLf & "Content-Length: " & Body.Length.ToString & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        S.Client.GetStream.Write(Head, 0, Head.Length)
        S.Client.GetStream.Write(Body, 0, Body.Length)
        Return True
    End Function

#End Region

#Region "Totals, visit lists, reports"

    Private Function VisitsOfSite(ByVal SiteKey As String, ByVal FromDay As Date, ByVal ToDay As Date) As List(Of String)
        Return VisitRecords.Where(Function(V) ValueOf(Of String)(V, "SiteKey") = SiteKey AndAlso InDays(ValueOf(Of Date)(V, "VisitDate"), FromDay, ToDay)).
            OrderBy(Function(V) ValueOf(Of Date)(V, "VisitDate")).ToList
    End Function

    ''' <summary>Records the visit of a visitor who came while the server runs (ChatServer.Chats.vb) as the data file's visits are; each page view renews it.</summary>
    Private Sub RecordVisit(ByVal V As clsPlayedVisitor)
        If V.VisitID = 0 Then V.VisitID = VisitRecords.Select(Function(R) ValueOf(Of Integer)(R, "VisitID")).DefaultIfEmpty(0).Max + 1
        VisitRecords.RemoveAll(Function(R) ValueOf(Of Integer)(R, "VisitID") = V.VisitID)
        Dim X As clsXML = NewPayload()
        X.Append(V.SiteKey, "SiteKey")
        X.Append(V.VisitID, "VisitID")
        X.Append(V.Number, "VisitNumber")
        X.Append(1, "Visits")
        X.Append(V.SessionStarted, "VisitDate")
        X.Append(CInt((V.LastSeen - V.SessionStarted).TotalSeconds), "SecondsOnSite")
        X.Append(V.IP, "IP")
        X.Append(If(V.Pages.Count = 0, "", V.Pages(0).Value), "FirstPage")
        VisitRecords.Add(X.GetXML & Block("Pages", Element(VisitorDetailPayload(V), "PagesViewed")))
    End Sub

    Private Shared Function PagesSeen(ByVal Visit As String) As Integer
        Return Elements(Element(Visit, "Pages")).Count
    End Function

    ' The site's figures for the days FromDay to ToDay, counted from its visits and chats.
    Private Function Totals(ByVal SiteKey As String, ByVal FromDay As Date, ByVal ToDay As Date) As String
        Dim Visits As List(Of String) = VisitsOfSite(SiteKey, FromDay, ToDay)
        Dim Chats As List(Of clsArchivedChat) = ChatsOfSite(SiteKey).Where(Function(C) InDays(C.Value(Of Date)("StartDate"), FromDay, ToDay)).ToList
        Dim Rated As List(Of clsArchivedChat) = Chats.Where(Function(C) C.Value(Of Integer)("Rating") > 0).ToList
        Dim Scored As List(Of clsArchivedChat) = Chats.Where(Function(C) C.Value(Of Integer)("SentimentScore") > 0).ToList
        Dim X As clsXML = NewPayload()
        X.Append(FromDay.Date, "ForDate")
        X.Append(Visits.Count, "NoVisitorsToday")
        X.Append(Visits.Where(Function(V) ValueOf(Of Integer)(V, "Visits") <= 1).Count, "NoNewVisitorsToday")
        X.Append(Visits.Sum(Function(V) PagesSeen(V)), "NoPageViews")
        X.Append(Visits.Where(Function(V) ValueOf(Of Boolean)(V, "IsProspect")).Count, "NoProspects")
        X.Append(Chats.Count, "NoChatRequests")
        X.Append(Chats.Where(Function(C) C.Value(Of Boolean)("Missed")).Count, "NoChatsMissed")
        X.Append(If(Rated.Count = 0, 0, CInt(Rated.Average(Function(C) C.Value(Of Integer)("Rating")))), "AverageRating")
        X.Append(If(Scored.Count = 0, 0, CInt(Scored.Average(Function(C) C.Value(Of Integer)("SentimentScore")))), "AverageSentiment")
        Return X.GetXML
    End Function

    ' Today and the four weeks before, one Day each (the weekday averages are taken over them).
    Private Function DaySummary(ByVal S As clsSession, ByVal P As String) As String
        Dim SiteKey As String = ValueOf(Of String)(P, "SiteKey")
        Dim Today As Date = Date.Today
        Return PayloadOf("Today", Today) & String.Concat(Enumerable.Range(0, 29).Reverse.Select(Function(N) Block("Day", Totals(SiteKey, Today.AddDays(-N), Today.AddDays(-N)))))
    End Function

    ' This month before today (the client adds today) and last month up to the same day of the month.
    Private Function MonthSummary(ByVal S As clsSession, ByVal P As String) As String
        Dim SiteKey As String = ValueOf(Of String)(P, "SiteKey")
        Dim Today As Date = Date.Today
        Dim ThisMonth As New Date(Today.Year, Today.Month, 1)
        Dim LastMonth As Date = ThisMonth.AddMonths(-1)
        Return Block("ThisMonth", Totals(SiteKey, ThisMonth, Today.AddDays(-1))) &
            Block("LastMonth", Totals(SiteKey, LastMonth, LastMonth.AddDays(Math.Min(Today.Day, Date.DaysInMonth(LastMonth.Year, LastMonth.Month)) - 1)))
    End Function

    Private Function VisitListPayload(ByVal SiteKey As String, ByVal Day As Date) As String
        Return String.Concat(VisitsOfSite(SiteKey, Day, Day).Select(Function(V) Block("Visit", Stripped(V, "Pages", "FormVariables") &
            PayloadOf("PagesSeen", PagesSeen(V)) & PayloadOf("VisitDuration", TimeSpan.FromSeconds(ValueOf(Of Integer)(V, "SecondsOnSite")).ToString("hh\:mm\:ss")))))
    End Function

    Private Function VisitList(ByVal S As clsSession, ByVal P As String) As String
        If Not S.Account.HasRight("CanViewReports") Then Return ErrorReply("You may not view visit lists.")
        Return VisitListPayload(ValueOf(Of String)(P, "SiteKey"), ValueOf(Of Date)(P, "Date"))
    End Function

    ' The visit as clsVisitDetail: its own fields, the pages and form fields, and the names the detail gives them.
    Private Function VisitListDetail(ByVal S As clsSession, ByVal P As String) As String
        If Not S.Account.HasRight("CanViewReports") Then Return ErrorReply("You may not view visit lists.")
        Dim V As String = VisitRecords.FirstOrDefault(Function(X) ValueOf(Of String)(X, "SiteKey") = ValueOf(Of String)(P, "SiteKey") AndAlso ValueOf(Of Integer)(X, "VisitID") = ValueOf(Of Integer)(P, "VisitID"))
        If V Is Nothing Then Return ErrorReply("That visit is no longer kept.")
        Return Stripped(V, "Pages") & Block("PagesViewed", If(Element(V, "Pages"), "")) & PayloadOf("SessionStarted", ValueOf(Of Date)(V, "VisitDate")) &
            PayloadOf("Chatted", ValueOf(Of Boolean)(V, "IsChatted")) & PayloadOf("Invited", ValueOf(Of Boolean)(V, "IsInvited")) & PayloadOf("Customer", ValueOf(Of Boolean)(V, "IsCustomer"))
    End Function

    ' Results in the form of clsUserReportResultSet.Data, counted by the report's Source from the site's chats and visits.
    Private Function ReportResults(ByVal S As clsSession, ByVal P As String) As String
        If Not S.Account.HasRight("CanViewReports") Then Return ErrorReply("You may not run reports.")
        Dim R As String = ReportRecords.FirstOrDefault(Function(Rec) ValueOf(Of Integer)(Rec, "ID") = ValueOf(Of Integer)(P, "ID"))
        If R Is Nothing Then Return ErrorReply("There is no such report.")
        Dim SiteKey As String = ValueOf(Of String)(P, "SiteKey")
        If ValueOf(Of String)(R, "SiteKeys").Length > 0 AndAlso Not clsPreviousChat.SplitNames(ValueOf(Of String)(R, "SiteKeys")).Contains(SiteKey) Then Return ErrorReply("This report is not available for that site.")
        Dim FromDay As Date = ValueOf(Of Date)(P, "FromDate")
        Dim ToDay As Date = If(ValueOf(Of Boolean)(R, "HasForDate"), FromDay, ValueOf(Of Date)(P, "ToDate"))
        If ToDay.Date < FromDay.Date Then Return ErrorReply("The report period ends before it starts.")
        If (ToDay - FromDay).TotalDays > 366 Then Return ErrorReply("A report covers a year at most.")
        Dim X As clsXML = NewPayload()
        Dim Chats As List(Of clsArchivedChat) = ChatsOfSite(SiteKey).Where(Function(C) InDays(C.Value(Of Date)("StartDate"), FromDay, ToDay)).ToList
        Select Case ValueOf(Of String)(R, "Source")
            Case "ChatsByDay"
                AddColumn(X, "Date", "date", 0, False, False)
                AddColumn(X, "Chats", "int", 1, True, False)
                AddColumn(X, "Missed", "int", 1, True, False)
                For Each OneDay In Chats.GroupBy(Function(C) C.Value(Of Date)("StartDate").Date)
                    AddLine(X, OneDay.Key.ToString(DateFormat, CultureInfo.InvariantCulture), OneDay.Count, OneDay.Where(Function(C) C.Value(Of Boolean)("Missed")).Count)
                Next
            Case "ChatsByOperator"
                AddColumn(X, "Operator", "nvarchar", 0, False, False)
                AddColumn(X, "Chats", "int", 1, True, False)
                AddColumn(X, "AverageRating", "int", 1, False, True)
                For Each Op In Chats.SelectMany(Function(C) clsPreviousChat.SplitNames(C.Value(Of String)("TakenByUser")).Select(Function(N) New With {.Name = N, .Chat = C})).GroupBy(Function(T) T.Name).OrderBy(Function(G) G.Key)
                    Dim Rated = Op.Where(Function(T) T.Chat.Value(Of Integer)("Rating") > 0).ToList
                    AddLine(X, Op.Key, Op.Count, If(Rated.Count = 0, 0, CInt(Rated.Average(Function(T) T.Chat.Value(Of Integer)("Rating")))))
                Next
            Case "VisitsByDay"
                AddColumn(X, "Date", "date", 0, False, False)
                AddColumn(X, "Visits", "int", 1, True, False)
                AddColumn(X, "PageViews", "int", 1, True, False)
                For Each OneDay In VisitsOfSite(SiteKey, FromDay, ToDay).GroupBy(Function(V) ValueOf(Of Date)(V, "VisitDate").Date)
                    AddLine(X, OneDay.Key.ToString(DateFormat, CultureInfo.InvariantCulture), OneDay.Count, OneDay.Sum(Function(V) PagesSeen(V)))
                Next
            Case Else
                Return ErrorReply("The report cannot be run.")
        End Select
        Return Block("Data", X.GetXML)
    End Function

    Private Shared Sub AddColumn(ByVal X As clsXML, ByVal Name As String, ByVal Type As String, ByVal Align As Integer, ByVal Total As Boolean, ByVal Average As Boolean)
        X.XMLSectionStart("Column")
        X.Append(Name, "Name")
        X.Append(Type, "Type")
        X.Append(Align, "Align")
        X.Append(Total, "Total")
        X.Append(Average, "Average")
        X.XMLSectionEnd("Column")
    End Sub

    Private Shared Sub AddLine(ByVal X As clsXML, ByVal ParamArray Values() As Object)
        X.Append(String.Join(vbTab, Values.Select(Function(V) Convert.ToString(V, CultureInfo.InvariantCulture))), "Line")
    End Sub

#End Region

#Region "Options, server status and log"

    ' "Key=Value" lines into the operator's settings.
    Private Function OperatorOptions(ByVal S As clsSession, ByVal P As String) As String
        For Each Line As String In ValueOf(Of String)(P, "Options").Split(New Char() {ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
            Dim Eq As Integer = Line.IndexOf("="c)
            If Eq > 0 Then S.Settings(Line.Substring(0, Eq).Trim) = Line.Substring(Eq + 1)
        Next
        Return Nothing
    End Function

    Private Const NotServerAdmin As String = "Only the server's administrators may do that."

    Private Shared Function IsServerAdmin(ByVal S As clsSession) As Boolean
        Return S.Account.HasRight("SuperAdmin") OrElse S.Account.HasRight("Admin")
    End Function

    Private Function ServerStatusPayload() As String
        Dim Today As Date = Date.Today
        Dim Up As TimeSpan = Now - StartedAt
        Dim X As clsXML = NewPayload()
        X.Append(ValueOf(Of String)(Licence, "AppTitle"), "Application")
        X.Append(ValueOf(Of String)(ServerInfo, "ServerBuild"), "Build")
        X.Append(StartedAt, "StartedDate")
        X.Append(CInt(Math.Floor(Up.TotalDays)).ToString & " days " & Up.ToString("hh\:mm\:ss"), "UpTime")
        X.Append(Sessions.Where(Function(S) S.LoggedIn).Count, "UsersConnected")
        X.Append(PeakUsers, "UsersPeakToday")
        X.Append(ArchivedChats.Values.Where(Function(C) InDays(C.Value(Of Date)("StartDate"), Today, Today)).Count, "ChatsToday")
        X.Append(VisitRecords.Where(Function(V) InDays(ValueOf(Of Date)(V, "VisitDate"), Today, Today)).Sum(Function(V) PagesSeen(V)), "PageViews")
        ' The stand-in's services never stop (SuperAdmin restarts them at once).
        X.Append("Running", "QueryServiceStatus")
        X.Append("Running", "GatewayServiceStatus")
        Return X.GetXML & ServerStatusData & Block("Sites", String.Concat(Sites.Values.Select(Function(Site) Block("Site", PayloadOf("Domain", ValueOf(Of String)(Site, "Domain"))))))
    End Function

    ' The log so far; the session then gets each new line.
    Private Function ServerLog(ByVal S As clsSession, ByVal P As String) As String
        If Not IsServerAdmin(S) Then Return ErrorReply(NotServerAdmin)
        LogListeners.Add(S)
        Return PayloadOf("Text", String.Join(vbLf, ServerLogLines))
    End Function

    ' The stand-in's services restart at once; the action is logged and the fresh status sent.
    Private Function SuperAdmin(ByVal S As clsSession, ByVal P As String) As String
        Dim Done As String
        Select Case ValueOf(Of String)(P, "Action")
            Case "RestartQueryService"
                Done = "Query service restarted"
            Case "RestartGatewayService"
                Done = "Gateway service restarted"
            Case "UpdateGeoIP"
                Done = "GeoIP data reloaded"
            Case Else
                Done = ""
        End Select
        If Not IsServerAdmin(S) OrElse Done.Length = 0 Then
            Push(S, "ErrorMessage", PayloadOf("Text", If(Done.Length = 0, "Unknown action.", NotServerAdmin)))
            Return Nothing
        End If
        LogEvent(Done & " by " & S.Account.UserName & ".")
        Push(S, "ServerStatus", ServerStatusPayload())
        Return Nothing
    End Function

#End Region
End Class
