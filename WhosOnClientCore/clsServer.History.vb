' clsServer's history and admin work: previous chats and search, tickets and transcripts, canned responses, documents, reports, day and month totals, visit lists, news, options and server status (wire notes at the top of clsServer.vb).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks

Partial Public Class clsServer

    Private Const OperatorMarker As String = "&isop=true"

    ''' <summary>The visit-list web service the server handed over after login (its token included); "" when it offers none.</summary>
    Private VisitListURL As String = ""

    ''' <summary>True once the server has sent the canned responses by itself after login, so the client need not ask.</summary>
    Public ReadOnly Property GetCannedResponsesAfterLoginEnabled As Boolean

    ''' <summary>e = a ChatUID the server deleted; it is gone from the sites' previous chats and search results.</summary>
    Public Event ChatUIDDeleted(sender As Object, e As String)
    Public Event ChatCannedResponsesReceived(sender As Object, e As EventArgs)
    ''' <summary>e = the site whose PreviousChats for the asked day were loaded.</summary>
    Public Event ChatPreviousListReceived(sender As Object, e As clsSite)
    ''' <summary>e = one previous chat added or changed in e.Site.PreviousChats (a chat closed, a ticket changed it).</summary>
    Public Event ChatPreviousListSingleReceived(sender As Object, e As clsPreviousChat)
    ''' <summary>e = the previous chat whose detail (Chat and its lines) arrived.</summary>
    Public Event ChatPreviousReceived(sender As Object, e As clsPreviousChat)
    Public Event ChatSearchReceived(sender As Object, e As clsSite)
    Public Event VisitListReceived(sender As Object, e As clsSite)
    Public Event VisitListDetailUpdated(sender As Object, e As clsVisitList)
    Public Event ReportReceived(sender As Object, e As clsUserReportResultSet)
    Public Event DocumentUploaded(sender As Object, e As clsUserUploadedFile)
    Public Event DocumentDownloaded(sender As Object, e As clsUserUploadedFile)
    Public Event NewsUpdated(sender As Object, e As EventArgs)
    Public Event ServerStatusReceived(sender As Object, e As EventArgs)
    Public Event ServerLogInitialReceived(sender As Object, e As String)
    Public Event ServerLogReceived(sender As Object, e As String)

    Private Sub RegisterHistoryHandlers()
        PushHandlers("CannedResponses") = Sub(X)
                                              _GetCannedResponsesAfterLoginEnabled = True
                                              ApplyCannedResponses(X)
                                          End Sub
        PushHandlers("Documents") = AddressOf OnDocuments
        PushHandlers("Reports") = AddressOf OnReports
        PushHandlers("WebServices") = Sub(X) VisitListURL = ValueOf(Of String)(X.XML, "VisitListURL")
        PushHandlers("PreviousChat") = AddressOf OnPreviousChat
        PushHandlers("ChatsDeleted") = AddressOf OnChatsDeleted
        PushHandlers("ServerStatus") = AddressOf ApplyServerStatus
        PushHandlers("ServerLog") = Sub(X) RaiseEvent ServerLogReceived(Me, ValueOf(Of String)(X.XML, "Text"))
        SessionResets.Add(AddressOf ResetHistory)
    End Sub

    Private Sub ResetHistory()
        _GetCannedResponsesAfterLoginEnabled = False
        VisitListURL = ""
        UserReports.List.Clear()
        UserUploadedFiles.List.Clear()
        CannedResponses.Responses.Clear()
        CannedResponses.BuildTree()
        CannedResponses.Received = False
        ResetToDefaults(ServerStatus)
        ServerStatus.Sites.Clear()
    End Sub

    ' A request whose answer the caller does not wait for: sent from a worker thread, the reply (Nothing when none came)
    ' handed to Apply on the UI thread. False when there is no session.
    Private Function RequestLater(ByVal Command As String, ByVal X As clsXML, ByVal Apply As Action(Of clsXML)) As Boolean
        If Not IsConnected Then Return False
        Task.Run(Sub()
                     Dim Reply As clsXML = Request(Command, X)
                     RaiseOnUiThread(Sub() Apply(Reply))
                 End Sub)
        Return True
    End Function

    ' On the UI thread: True, and the operator told why while the session is on, when the reply is a refusal or none came.
    Private Function Failed(ByVal Reply As clsXML) As Boolean
        Dim Err As String = ReplyError(Reply)
        If Err.Length = 0 Then Return False
        If IsConnected Then RaiseEvent UserErrorMessageReceived(Me, Err)
        Return True
    End Function

    Private Shared Function SitePayload(ByVal Site As clsSite) As clsXML
        Dim X As clsXML = NewPayload()
        X.Append(If(Site Is Nothing, "", Site.SiteKey), "SiteKey")
        Return X
    End Function

#Region "Previous chats, search, tickets, transcripts"

    ' The held previous chat of the payload's site and ChatUID, updated; one per chat, shared by the day lists, searches
    ' and visitors' lists. Nothing for a site the operator does not have.
    Private Function UpdatePreviousChat(ByVal Payload As String) As clsPreviousChat
        Dim Site As clsSite = Sites(ValueOf(Of String)(Payload, "SiteKey"))
        If Site Is Nothing Then Return Nothing
        Dim UID As String = ValueOf(Of String)(Payload, "ChatUID")
        Dim PC As clsPreviousChat = Site.PreviousChats(UID)
        If PC Is Nothing Then
            PC = New clsPreviousChat With {.Site = Site}
            Site.PreviousChats.Dictionary(UID) = PC
        End If
        ReadInto(PC, Payload)
        Return PC
    End Function

    ''' <summary>Loads the site's previous chats of that day into Site.PreviousChats; ChatPreviousListReceived follows.</summary>
    Public Sub GetPreviousChatsForSite(ByVal Site As clsSite, ByVal ForDate As Date)
        Dim X As clsXML = SitePayload(Site)
        X.Append(ForDate.Date, "Date")
        Site.ChatSearchRunningPrevious = True
        Dim Sent As Boolean = RequestLater("PreviousChats", X,
            Sub(Reply)
                Site.ChatSearchRunningPrevious = False
                If Failed(Reply) Then Return
                Dim Listed As New HashSet(Of String)
                For Each P As String In Items(Reply, "Chat")
                    Dim PC As clsPreviousChat = UpdatePreviousChat(P)
                    If PC IsNot Nothing Then Listed.Add(PC.ChatUID)
                Next
                ' Chats of that day the server no longer lists were deleted.
                For Each Gone In Site.PreviousChats.Dictionary.Where(Function(KV) KV.Value.StartDate.Date = ForDate.Date AndAlso Not Listed.Contains(KV.Key)).ToList
                    Site.PreviousChats.Dictionary.Remove(Gone.Key)
                Next
                RaiseEvent ChatPreviousListReceived(Me, Site)
            End Sub)
        If Not Sent Then Site.ChatSearchRunningPrevious = False
    End Sub

    ''' <summary>Loads the earlier chats of this chat's visitor into CV.PreviousChats (the chat view polls them); once per chat.</summary>
    Public Sub GetPreviousChatsForVisitor(ByVal CV As clsChattingVisitor)
        If CV.Site Is Nothing Then Return
        CV.PreviousChatsRequested = True
        Dim X As clsXML = SitePayload(CV.Site)
        X.Append(CV.ChatUID, "ChatUID")
        X.Append(CV.VisitorUsername, "Username")
        X.Append(If(CV.ContactEmail.Length > 0, CV.ContactEmail, CV.Chat.EmailAddress), "EmailAddress")
        X.Append(CV.IPAddress, "IPAddress")
        RequestLater("VisitorChats", X,
            Sub(Reply)
                If Failed(Reply) Then Return
                For Each P As String In Items(Reply, "Chat")
                    Dim PC As clsPreviousChat = UpdatePreviousChat(P)
                    If PC IsNot Nothing Then CV.PreviousChats.Dictionary(PC.ChatUID) = PC
                Next
            End Sub)
    End Sub

    ''' <summary>The visitors' earlier chats for every open visitor chat not yet asked for (the supervisor view).</summary>
    Public Sub GetAllCurrentPreviousChats()
        For Each CV As clsChattingVisitor In ChattingVisitors.Dictionary.Values.ToList
            If Not CV.IsOtherOperator AndAlso Not CV.PreviousChatsRequested Then GetPreviousChatsForVisitor(CV)
        Next
    End Sub

    ''' <summary>Loads the detail (PC.Chat with its lines) of a previous chat; ChatPreviousReceived(PC) follows.</summary>
    Public Sub GetPreviousChat(ByVal Site As clsSite, ByVal PC As clsPreviousChat)
        Dim X As clsXML = SitePayload(Site)
        X.Append(PC.ChatUID, "ChatUID")
        RequestLater("PreviousChat", X,
            Sub(Reply)
                If Failed(Reply) Then Return
                If PC.Site Is Nothing Then PC.Site = Site
                ' The summary fields and, through its Chat element, the chat's own; the lines need their constructor.
                ReadInto(PC, Reply.XML)
                PC.Chat.ChatLines.Clear()
                For Each L As KeyValuePair(Of String, String) In Elements(Element(Reply.XML, "Lines"))
                    Dim Line As New clsChatLine(Date.MinValue)
                    ReadInto(Line, L.Value)
                    PC.Chat.ChatLines.Add(Line)
                Next
                PC.Chat.IsPrevious = True
                PC.ChatDetailReceived = True
                RaiseEvent ChatPreviousReceived(Me, PC)
            End Sub)
    End Sub

    ''' <summary>
    ''' Searches the site's chats of the period (whole days) for the term; False when it could not be asked. The results
    ''' come as ChatSearchReceived in Site.ChatSearchResults, a refusal in Site.ChatSearchLastError.
    ''' </summary>
    Public Function ChatSearch(ByVal Site As clsSite, ByVal FromDate As Date, ByVal ToDate As Date, ByVal SearchTerm As String) As Boolean
        SearchTerm = If(SearchTerm, "")
        Site.ChatSearchLastFromDate = FromDate
        Site.ChatSearchLastToDate = ToDate
        Site.ChatSearchLastSearchTerm = SearchTerm
        Site.ChatSearchLastError = ""
        Dim X As clsXML = SitePayload(Site)
        X.Append(FromDate.Date, "FromDate")
        X.Append(ToDate.Date, "ToDate")
        X.Append(SearchTerm, "SearchTerm")
        Site.ChatSearchRunning = True
        Dim Sent As Boolean = RequestLater("ChatSearch", X,
            Sub(Reply)
                Site.ChatSearchRunning = False
                Site.ChatSearchLastError = ReplyError(Reply)
                Site.ChatSearchResults.Clear()
                If Site.ChatSearchLastError.Length = 0 Then
                    For Each P As String In Items(Reply, "Chat")
                        Dim PC As clsPreviousChat = UpdatePreviousChat(P)
                        If PC Is Nothing Then Continue For
                        PC.IsFromSearch = True
                        PC.IsFromSearchTerm = SearchTerm
                        Site.ChatSearchResults.Add(PC)
                    Next
                End If
                RaiseEvent ChatSearchReceived(Me, Site)
            End Sub)
        If Not Sent Then Site.ChatSearchRunning = False
        Return Sent
    End Function

    ''' <summary>Deletes chats (comma-separated ChatUIDs) of the site; every operator then gets ChatUIDDeleted for each.</summary>
    Public Sub DeleteChats(ByVal Site As clsSite, ByVal ChatUIDs As String)
        Dim X As clsXML = SitePayload(Site)
        X.Append(If(ChatUIDs, ""), "ChatUIDs")
        Send("DeleteChats", X)
    End Sub

    ''' <summary>Raises a ticket from the chat with PC.Ticket, the contact fields and PC.Chat.Notes; the outcome comes as a message.</summary>
    Public Sub SendTicket(ByVal PC As clsPreviousChat)
        Dim X As clsXML = SitePayload(PC.Site)
        ' A ticket from a live chat (the ticket window sets only PC.Chat) names that chat.
        X.Append(If(PC.ChatUID.Length > 0, PC.ChatUID, If(ChatOf(PC.Chat)?.ChatUID, "")), "ChatUID")
        X.XMLSectionStart("Ticket")
        For Each P As Reflection.PropertyInfo In GetType(clsPreviousChatTicket).GetProperties
            X.Append(P.GetValue(PC.Ticket), P.Name)
        Next
        X.XMLSectionEnd("Ticket")
        X.Append(PC.ContactName, "ContactName")
        X.Append(PC.ContactEmail, "ContactEmail")
        X.Append(PC.ContactTelephone, "ContactTelephone")
        X.Append(PC.ContactCompany, "ContactCompany")
        X.Append(PC.ContactCountry, "ContactCountry")
        X.Append(PC.Chat.Notes, "Notes")
        Send("Ticket", X)
    End Sub

    ''' <summary>Has the server mail the chat's transcript (as PDF when AsPDF) or, with AsSMS, text SubjectOrSMSText to the number EmailOrSMSTo.</summary>
    Public Sub SendTranscriptPreviousChat(ByVal PC As clsPreviousChat, ByVal EmailOrSMSTo As String, ByVal EmailFrom As String, ByVal SubjectOrSMSText As String, ByVal AsSMS As Boolean, ByVal AsPDF As Boolean)
        Dim X As clsXML = SitePayload(PC.Site)
        X.Append(PC.ChatUID, "ChatUID")
        X.Append(If(EmailOrSMSTo, ""), "To")
        X.Append(If(EmailFrom, ""), "From")
        X.Append(If(SubjectOrSMSText, ""), "Subject")
        X.Append(AsSMS, "AsSMS")
        X.Append(AsPDF, "AsPDF")
        Send("PreviousChatTranscript", X)
    End Sub

    Private Sub OnPreviousChat(ByVal X As clsXML)
        Dim PC As clsPreviousChat = UpdatePreviousChat(X.XML)
        If PC IsNot Nothing Then RaiseEvent ChatPreviousListSingleReceived(Me, PC)
    End Sub

    Private Sub OnChatsDeleted(ByVal X As clsXML)
        For Each UID As String In clsPreviousChat.SplitNames(ValueOf(Of String)(X.XML, "ChatUIDs"))
            For Each Site As clsSite In Sites.Dictionary.Values
                Site.PreviousChats.Dictionary.Remove(UID)
                Site.ChatSearchResults.RemoveAll(Function(PC) PC.ChatUID = UID)
            Next
            For Each CV As clsChattingVisitor In ChattingVisitors.Dictionary.Values
                CV.PreviousChats.Dictionary.Remove(UID)
            Next
            RaiseEvent ChatUIDDeleted(Me, UID)
        Next
    End Sub

#End Region

#Region "Canned responses"

    ''' <summary>Loads the canned responses (blocking: the client reads them right after); ChatCannedResponsesReceived follows.</summary>
    Public Sub GetCannedResponses()
        Dim Reply As clsXML = Ask("CannedResponses", Nothing)
        If Reply IsNot Nothing Then ApplyCannedResponses(Reply)
    End Sub

    ' The listed responses replace the held ones; a response of a known ID is updated in place (its sent count stays).
    Private Sub ApplyCannedResponses(ByVal X As clsXML)
        Dim Listed As New List(Of clsCannedResponse)
        For Each P As String In Items(X, "CannedResponse")
            Dim R As clsCannedResponse = CannedResponses.ResponseFromID(ValueOf(Of String)(P, "ID"))
            If R Is Nothing Then R = New clsCannedResponse
            ReadInto(R, P)
            Listed.Add(R)
        Next
        CannedResponses.Responses.Clear()
        CannedResponses.Responses.AddRange(Listed)
        CannedResponses.BuildTree()
        CannedResponses.Changed = True
        CannedResponses.Received = True
        RaiseOnUiThread(Sub() RaiseEvent ChatCannedResponsesReceived(Me, EventArgs.Empty))
    End Sub

    Private Shared Function CannedPayload(ByVal CR As clsCannedResponse) As clsXML
        Dim X As clsXML = NewPayload()
        X.Append(CR.ID, "ID")
        X.Append(CR.ParentID, "ParentID")
        X.Append(CR.Subject, "Subject")
        X.Append(CR.Response, "Response")
        X.Append(CR.Keywords, "Keywords")
        X.Append(CR.SiteKeys, "SiteKeys")
        X.Append(CR.Attachments, "Attachments")
        Return X
    End Function

    ''' <summary>Stores a new response of my own; its new ID (&gt; 0), also set on CR, which joins CannedResponses. -1 when refused.</summary>
    Public Function CannedResponseAddOnServer(ByVal CR As clsCannedResponse) As Integer
        Dim Reply As clsXML = Ask("CannedResponseAdd", CannedPayload(CR))
        If Reply Is Nothing Then Return -1
        ReadInto(CR, Reply.XML)
        CannedResponses.Add(CR)
        Return CInt(Val(CR.ID))
    End Function

    Public Sub CannedResponseUpdateOnServer(ByVal CR As clsCannedResponse)
        If Ask("CannedResponseUpdate", CannedPayload(CR)) IsNot Nothing Then CannedResponses.Changed = True
    End Sub

    ''' <summary>0 when the server deleted the response (the client then drops it with CannedResponses.DeleteForID); -1 when refused.</summary>
    Public Function CannedResponseDeleteOnServer(ByVal ID As String) As Integer
        Dim X As clsXML = NewPayload()
        X.Append(If(ID, ""), "ID")
        Return If(Ask("CannedResponseDelete", X) IsNot Nothing, 0, -1)
    End Function

#End Region

#Region "Documents"

    ' The held document of the payload's hashed name, updated; a new one joins UserUploadedFiles.
    Private Function UpdateDocument(ByVal Payload As String) As clsUserUploadedFile
        Dim F As clsUserUploadedFile = UserUploadedFiles.DocumentFromHashedFileName(ValueOf(Of String)(Payload, "HashedFileName"))
        If F Is Nothing Then
            F = New clsUserUploadedFile
            UserUploadedFiles.List.Add(F)
        End If
        ReadInto(F, Payload)
        Return F
    End Function

    ' A hashed name as links carry it: the operator marker becomes IsOperator (an operator's fetch does not use up a
    ' single-use file).
    Private Shared Function DocumentPayload(ByVal HashedFileName As String) As clsXML
        Dim Name As String = If(HashedFileName, "")
        Dim X As clsXML = NewPayload()
        X.Append(Replace(Name, OperatorMarker, "", 1, -1, CompareMethod.Text).Trim, "HashedFileName")
        X.Append(Name.IndexOf(OperatorMarker, StringComparison.OrdinalIgnoreCase) >= 0, "IsOperator")
        Return X
    End Function

    Private Sub OnDocuments(ByVal X As clsXML)
        Dim Listed As New HashSet(Of clsUserUploadedFile)
        For Each P As String In Items(X, "Document")
            Listed.Add(UpdateDocument(P))
        Next
        UserUploadedFiles.List.RemoveAll(Function(F) Not Listed.Contains(F))
    End Sub

    ''' <summary>
    ''' Uploads a local file (blocking); the stored file's URL, or "Error [text]". The file joins UserUploadedFiles before
    ''' this returns; DocumentUploaded follows.
    ''' </summary>
    Public Function DocumentSaveOnServer(ByVal FileName As String, Optional ByVal SingleUse As Boolean = False, Optional ByVal Site As clsSite = Nothing) As String
        Dim Contents() As Byte
        Try
            Contents = File.ReadAllBytes(FileName)
        Catch ex As Exception
            Return "Error [" & ex.Message & "]"
        End Try
        Dim X As clsXML = SitePayload(Site)
        ' The client hands Windows paths; only the name goes.
        X.Append(FileName.Substring(FileName.LastIndexOfAny({"\"c, "/"c}) + 1), "FileName")
        X.Append(SingleUse, "SingleUse")
        X.Append(Convert.ToBase64String(Contents), "Data")
        Dim Reply As clsXML = Request("DocumentSave", X)
        Dim Err As String = ReplyError(Reply)
        If Err.Length > 0 Then Return "Error [" & Err & "]"
        Dim F As clsUserUploadedFile = UpdateDocument(Reply.XML)
        RaiseOnUiThread(Sub() RaiseEvent DocumentUploaded(Me, F))
        Return F.URL
    End Function

    ''' <summary>The file's details (blocking; "&amp;isop=true" may follow the name); Nothing for an unknown or expired file.</summary>
    Public Function DocumentGetInfo(ByVal HashedFileName As String) As clsUserUploadedFile
        Dim Reply As clsXML = Request("DocumentInfo", DocumentPayload(HashedFileName))
        If ReplyError(Reply).Length > 0 Then Return Nothing
        Return UpdateDocument(Reply.XML)
    End Function

    ''' <summary>Fetches the file's contents; DocumentDownloaded follows with Contents filled.</summary>
    Public Sub DocumentGet(ByVal HashedFileName As String)
        RequestLater("DocumentGet", DocumentPayload(HashedFileName),
            Sub(Reply)
                If Failed(Reply) Then Return
                Dim F As clsUserUploadedFile = UpdateDocument(Reply.XML)
                F.Contents = Convert.FromBase64String(ValueOf(Of String)(Reply.XML, "Data"))
                RaiseEvent DocumentDownloaded(Me, F)
            End Sub)
    End Sub

    ''' <summary>Deletes the file (blocking): "OK", when it has also left UserUploadedFiles, or "Error [text]".</summary>
    Public Function DocumentDelete(ByVal HashedFileName As String) As String
        Dim Err As String = ReplyError(Request("DocumentDelete", DocumentPayload(HashedFileName)))
        If Err.Length > 0 Then Return "Error [" & Err & "]"
        UserUploadedFiles.List.Remove(UserUploadedFiles.DocumentFromHashedFileName(HashedFileName))
        Return "OK"
    End Function

    ''' <summary>Pins the file, or unpins a pinned one (blocking: F.Pinned is read right after).</summary>
    Public Sub DocumentPin(ByVal F As clsUserUploadedFile)
        Dim X As clsXML = DocumentPayload(F.HashedFileName)
        X.Append(Not F.Pinned, "Pinned")
        Dim Reply As clsXML = Ask("DocumentPin", X)
        If Reply IsNot Nothing Then ReadInto(F, Reply.XML)
    End Sub

    ''' <summary>Reads a URL the server handed over (e.g. a document's) into Into, at position 0 (blocking); False when it failed.</summary>
    Public Function DownloadFile(ByVal URL As String, ByVal Into As MemoryStream) As Boolean
        Try
            Dim Data() As Byte = HttpGet(URL)
            Into.Write(Data, 0, Data.Length)
            Into.Position = 0
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' An HTTP GET of a server address, through the HTTP proxy when one is set for the connection.
    Private Function HttpGet(ByVal URL As String) As Byte()
        Dim Req As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
        Req.Timeout = RequestTimeoutMs
        Req.Proxy = Nothing
        If FirewallType = ProxyType.ProxyTunnel Then
            Req.Proxy = New WebProxy(FirewallHost, FirewallPort)
            If FirewallUser.Length > 0 Then Req.Proxy.Credentials = New NetworkCredential(FirewallUser, FirewallPass)
        End If
        Using Resp As WebResponse = Req.GetResponse, S As Stream = Resp.GetResponseStream, M As New MemoryStream
            S.CopyTo(M)
            Return M.ToArray
        End Using
    End Function

#End Region

#Region "Reports, totals, visit lists"

    Private Sub OnReports(ByVal X As clsXML)
        Dim Listed As New HashSet(Of clsUserReport)
        For Each P As String In Items(X, "UserReport")
            Dim R As clsUserReport = UserReports.ReportForID(ValueOf(Of Integer)(P, "ID"))
            If R Is Nothing Then
                R = New clsUserReport
                UserReports.List.Add(R)
            End If
            ReadInto(R, P)
            Listed.Add(R)
        Next
        UserReports.List.RemoveAll(Function(R) Not Listed.Contains(R))
    End Sub

    ''' <summary>Runs the report with its Execute… values; ReportReceived follows with the result set kept in Report.Results.</summary>
    Public Sub GetReportResults(ByVal Report As clsUserReport)
        Dim SiteKey As String = Report.ExecuteSiteKey
        Dim FromDate As Date = Report.ExecuteFromDate
        Dim ToDate As Date = Report.ExecuteToDate
        Dim AlertNo As Integer = Report.ExecuteAlertNo
        Dim X As clsXML = NewPayload()
        X.Append(Report.ID, "ID")
        X.Append(SiteKey, "SiteKey")
        X.Append(FromDate.Date, "FromDate")
        X.Append(ToDate.Date, "ToDate")
        X.Append(AlertNo, "AlertNo")
        Report.RequestingData = True
        Dim Sent As Boolean = RequestLater("ReportResults", X,
            Sub(Reply)
                Report.RequestingData = False
                Dim RS As clsUserReportResultSet = Report.ResultsForSiteKey(SiteKey)
                If RS Is Nothing Then
                    RS = New clsUserReportResultSet
                    Report.Results(SiteKey) = RS
                End If
                RS.ThisReport = Report
                RS.SiteKey = SiteKey
                RS.FromDate = FromDate
                RS.ToDate = ToDate
                RS.AlertNo = AlertNo
                RS.LastError = ReplyError(Reply)
                RS.Data = If(RS.LastError.Length = 0, If(Element(Reply.XML, "Data"), ""), "")
                RaiseEvent ReportReceived(Me, RS)
            End Sub)
        If Not Sent Then Report.RequestingData = False
    End Sub

    ''' <summary>Loads the site's totals for today and the days before (TotalsToday, TotalsByDay); SiteUpdated follows.</summary>
    Public Sub GetDaySummary(ByVal Site As clsSite)
        RequestLater("DaySummary", SitePayload(Site),
            Sub(Reply)
                If Failed(Reply) Then Return
                For Each P As String In Items(Reply, "Day")
                    Dim T As clsDayTotals = Site.TotalsForDate(ValueOf(Of Date)(P, "ForDate"))
                    If T Is Nothing Then
                        T = New clsDayTotals
                        Site.TotalsByDay.Add(T)
                    End If
                    ReadInto(T, P)
                    T.NeedsUpdating = False
                Next
                Site.TotalsByDay.Sort(Function(A, B) A.ForDate.CompareTo(B.ForDate))
                ' Today's entry of TotalsByDay is TotalsToday, so the two never disagree.
                Dim Today As clsDayTotals = Site.TotalsForDate(ValueOf(Of Date)(Reply.XML, "Today"))
                If Today IsNot Nothing Then Site.TotalsToday = Today
                Site.ISDirty = True
                RaiseEvent SiteUpdated(Me, Site)
            End Sub)
    End Sub

    ''' <summary>Loads this month before today (TotalsThisMonth) and last month to the same day (TotalsLastMonthToCurrentDay); SiteUpdated follows.</summary>
    Public Sub GetMonthSummary(ByVal Site As clsSite)
        RequestLater("MonthSummary", SitePayload(Site),
            Sub(Reply)
                If Failed(Reply) Then Return
                ReadInto(Site.TotalsThisMonth, Element(Reply.XML, "ThisMonth"))
                ReadInto(Site.TotalsLastMonthToCurrentDay, Element(Reply.XML, "LastMonth"))
                Site.ISDirty = True
                RaiseEvent SiteUpdated(Me, Site)
            End Sub)
    End Sub

    ''' <summary>Loads the site's visit list of a day (Site.VisitListForDate); VisitListReceived follows.</summary>
    Public Sub GetVisitList(ByVal Site As clsSite, ByVal ForDate As Date)
        Dim X As clsXML = SitePayload(Site)
        X.Append(ForDate.Date, "Date")
        Site.VisitListsRunning = True
        If Not RequestLater("VisitList", X, Sub(Reply) ApplyVisitList(Site, ForDate, If(Failed(Reply), Nothing, Reply.XML))) Then Site.VisitListsRunning = False
    End Sub

    ''' <summary>As GetVisitList, through the web service whose address the server handed over at login.</summary>
    Public Sub GetVisitListViaWebService(ByVal Site As clsSite, ByVal ForDate As Date)
        If VisitListURL.Length = 0 Then
            RaiseOnUiThread(Sub() RaiseEvent UserErrorMessageReceived(Me, "The server offers no visit-list web service."))
            Return
        End If
        Dim URL As String = VisitListURL & If(VisitListURL.Contains("?"), "&", "?") & "sitekey=" & Uri.EscapeDataString(Site.SiteKey) &
            "&date=" & ForDate.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Site.VisitListsRunning = True
        Task.Run(Sub()
                     Dim Payload As String = Nothing
                     Dim Err As String = ""
                     Try
                         Payload = Encoding.UTF8.GetString(HttpGet(URL))
                     Catch ex As Exception
                         Err = "The visit list could not be fetched: " & ex.Message
                     End Try
                     RaiseOnUiThread(Sub()
                                         If Err.Length > 0 Then RaiseEvent UserErrorMessageReceived(Me, Err)
                                         ApplyVisitList(Site, ForDate, Payload)
                                     End Sub)
                 End Sub)
    End Sub

    ' The day's list replaces the held one; a visit of a known VisitID is updated in place (its detail stays).
    Private Sub ApplyVisitList(ByVal Site As clsSite, ByVal ForDate As Date, ByVal Payload As String)
        Site.VisitListsRunning = False
        If Payload Is Nothing Then Return
        Dim Day As clsVisitListForDate = Site.VisitListForDate(ForDate)
        If Day Is Nothing Then
            Day = New clsVisitListForDate
            Site.VisitLists(ForDate.Date) = Day
        End If
        Dim Held As Dictionary(Of Integer, clsVisitList) = Day.Visits.GroupBy(Function(V) V.VisitID).ToDictionary(Function(G) G.Key, Function(G) G.First)
        Day.Visits.Clear()
        For Each E As KeyValuePair(Of String, String) In Elements(Payload).Where(Function(K) K.Key = "Visit")
            Dim V As clsVisitList = Nothing
            If Not Held.TryGetValue(ValueOf(Of Integer)(E.Value, "VisitID"), V) Then V = New clsVisitList
            ReadInto(V, E.Value)
            Day.Visits.Add(V)
        Next
        Day.LastUpdated = Now
        RaiseEvent VisitListReceived(Me, Site)
    End Sub

    ''' <summary>Loads the detail of one visit of a visit list into Visit.VisitDetail; VisitListDetailUpdated follows.</summary>
    Public Sub GetVisitDetailForVisitList(ByVal Site As clsSite, ByVal Visit As clsVisitList)
        Dim X As clsXML = SitePayload(Site)
        X.Append(Visit.VisitID, "VisitID")
        RequestLater("VisitListDetail", X,
            Sub(Reply)
                If Failed(Reply) Then Return
                If Visit.VisitDetail Is Nothing Then Visit.VisitDetail = New clsVisitDetail
                ReadInto(Visit.VisitDetail, Reply.XML)
                Visit.VisitDetailUpdated = True
                RaiseEvent VisitListDetailUpdated(Me, Visit)
            End Sub)
    End Sub

#End Region

#Region "News, options, server status"

    ''' <summary>Fetches the news feed into NewsFeed.XML; NewsUpdated follows.</summary>
    Public Sub GetNews()
        RequestLater("News", Nothing,
            Sub(Reply)
                If Failed(Reply) Then Return
                NewsFeed.XML = Reply.XML
                RaiseEvent NewsUpdated(Me, EventArgs.Empty)
            End Sub)
    End Sub

    ''' <summary>Tells the server the client's options, one "Key=Value" line each.</summary>
    Public Sub OperatorSetOptions(ByVal OptionsKeyValueLines As String)
        If Not IsConnected Then Return
        Dim X As clsXML = NewPayload()
        X.Append(If(OptionsKeyValueLines, ""), "Options")
        Send("OperatorOptions", X)
    End Sub

    ''' <summary>Asks for the server's status (super admins); ServerStatusReceived follows with ServerStatus filled.</summary>
    Public Sub SuperAdminRequestServerStatus()
        RequestLater("ServerStatus", Nothing, Sub(Reply) If Not Failed(Reply) Then ApplyServerStatus(Reply))
    End Sub

    Private Sub ApplyServerStatus(ByVal X As clsXML)
        ReadInto(ServerStatus, X.XML)
        RaiseEvent ServerStatusReceived(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Asks for the server's log: ServerLogInitialReceived with the log so far, then ServerLogReceived with each new line.</summary>
    Public Sub SuperAdminRequestLog()
        RequestLater("ServerLog", Nothing, Sub(Reply) If Not Failed(Reply) Then RaiseEvent ServerLogInitialReceived(Me, ValueOf(Of String)(Reply.XML, "Text")))
    End Sub

    Public Sub SuperAdminRequestQueryServiceRestart()
        SendSuperAdmin("RestartQueryService")
    End Sub

    Public Sub SuperAdminRequestGatewayServiceRestart()
        SendSuperAdmin("RestartGatewayService")
    End Sub

    Public Sub SuperAdminRequestGEOIPUpdate()
        SendSuperAdmin("UpdateGeoIP")
    End Sub

    ' The server logs the action and answers with a ServerStatus push.
    Private Sub SendSuperAdmin(ByVal Action As String)
        Dim X As clsXML = NewPayload()
        X.Append(Action, "Action")
        Send("SuperAdmin", X)
    End Sub

#End Region

End Class
