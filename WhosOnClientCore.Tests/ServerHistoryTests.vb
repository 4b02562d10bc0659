' Tests of clsServer's previous chats, search, tickets, canned responses, documents, totals, visit lists, reports, news and server status, against the chat-server stand-in on a free loopback port.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Every test class in this xUnit collection runs one after another, since they share one global
''' server.
''' </summary>
<Collection("Globals.ThisServer")>
Public Class ServerHistoryTests
    Inherits StandInTests

    ' The stand-in's seed dates are moved so that the seed day is today.
    Private ReadOnly Today As Date = Date.Today

    ' A logged-in clsServer whose events are recorded as "Event" or "Event:argument".
    Private Function LogIn(UserName As String, Password As String) As clsServer
        Dim C As New clsServer
        Dim Q As New ConcurrentQueue(Of String)
        ' Saw finds this client's events through Seen.
        Seen(C) = Q
        AddHandler C.UserMessageReceived, Sub(s, e) Q.Enqueue("UserMessageReceived:" & e)
        AddHandler C.UserErrorMessageReceived, Sub(s, e) Q.Enqueue("UserErrorMessageReceived:" & e)
        AddHandler C.SiteUpdated, Sub(s, e) Q.Enqueue("SiteUpdated:" & e.SiteKey)
        AddHandler C.ChatCannedResponsesReceived, Sub(s, e) Q.Enqueue("ChatCannedResponsesReceived")
        AddHandler C.ChatPreviousListReceived, Sub(s, e) Q.Enqueue("ChatPreviousListReceived:" & e.SiteKey)
        AddHandler C.ChatPreviousListSingleReceived, Sub(s, e) Q.Enqueue("ChatPreviousListSingleReceived:" & e.ChatUID)
        AddHandler C.ChatPreviousReceived, Sub(s, e) Q.Enqueue("ChatPreviousReceived:" & e.ChatUID)
        AddHandler C.ChatUIDDeleted, Sub(s, e) Q.Enqueue("ChatUIDDeleted:" & e)
        AddHandler C.ChatSearchReceived, Sub(s, e) Q.Enqueue("ChatSearchReceived:" & e.SiteKey)
        AddHandler C.VisitListReceived, Sub(s, e) Q.Enqueue("VisitListReceived:" & e.SiteKey)
        AddHandler C.VisitListDetailUpdated, Sub(s, e) Q.Enqueue("VisitListDetailUpdated:" & e.VisitID)
        AddHandler C.ReportReceived, Sub(s, e) Q.Enqueue("ReportReceived:" & e.ThisReport.ID)
        AddHandler C.DocumentUploaded, Sub(s, e) Q.Enqueue("DocumentUploaded:" & e.FileName)
        AddHandler C.DocumentDownloaded, Sub(s, e) Q.Enqueue("DocumentDownloaded:" & e.FileName)
        AddHandler C.NewsUpdated, Sub(s, e) Q.Enqueue("NewsUpdated")
        AddHandler C.ServerStatusReceived, Sub(s, e) Q.Enqueue("ServerStatusReceived")
        AddHandler C.ServerLogInitialReceived, Sub(s, e) Q.Enqueue("ServerLogInitialReceived:" & e)
        AddHandler C.ServerLogReceived, Sub(s, e) Q.Enqueue("ServerLogReceived:" & e)
        ' The client's error text becomes the failure message if the login fails.
        Assert.True(C.Connect(Address, "", UserName, Password, "", ""), C.LastErrorText)
        ' The canned responses are the last of the login's data.
        Assert.True(Saw(C, "ChatCannedResponsesReceived"))
        Return C
    End Function

    ' A chat that closes at the stand-in: its summary and lines as the chats side hands them over.
    Private Sub CloseChat(ChatUID As String, Visitor As String, VisitorLine As String, OperatorLine As String)
        ' The chat summary and its lines are built as two XML texts and passed to ArchiveChat for
        ' site "1".
        Dim Summary As New clsXML With {.EmitSmall = True}
        Summary.Append(Visitor, "VisitorName")
        Summary.Append("Ann Lee", "TakenByUser")
        Summary.Append(Today.AddHours(12), "StartDate")
        Summary.Append(Today.AddHours(12.1), "EndDate")
        Summary.Append(3, "Rating")
        Dim Lines As New clsXML With {.EmitSmall = True}
        ' Both lines are dated at noon today, and only the operator's line has IsOperator set.
        For Each L In {VisitorLine, OperatorLine}
            Lines.XMLSectionStart("Line")
            Lines.Append(Today.AddHours(12), "Dated")
            Lines.Append(L, "Text")
            Lines.Append(L Is OperatorLine, "IsOperator")
            Lines.XMLSectionEnd("Line")
        Next
        Stand.ArchiveChat("1", ChatUID, Summary.GetXML, Lines.GetXML)
    End Sub

    Private Function PreviousChatOf(C As clsServer, Site As clsSite, ChatUID As String) As clsPreviousChat
        ' The whole list for today is requested, and the record is looked up only after it has
        ' arrived.
        C.GetPreviousChatsForSite(Site, Today)
        Assert.True(Saw(C, "ChatPreviousListReceived:" & Site.SiteKey))
        Return Site.PreviousChats(ChatUID)
    End Function

    <Fact>
    Public Sub AClosedChatIsListedReadBackAndDeleted()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Shop As clsSite = Ann.Sites("1")
        ' A live chat at the stand-in, taken, talked and ended by Ann, becomes a previous chat.
        Dim V As ChatServer.clsPlayedVisitor = Stand.VisitorArrive("1", "Nina Cole")
        Dim UID As String = Stand.VisitorChat(V.Number)
        Dim CV As clsChattingVisitor = ChatOf(Ann, UID)
        Ann.StartChat(CV)
        Assert.True(Eventually(Function() CV.TalkingToMe))
        Stand.VisitorSay(V.Number, "Can I pay by invoice?")
        Assert.True(Eventually(Function() CV.Chat.ChatLines.Any(Function(L) L.Text = "Can I pay by invoice?")))
        Ann.SendChatMessage(CV, "Yes, for orders over 100.")
        Ann.EndChat(CV)
        ' Ending the chat brings its single record without any list being requested.
        Assert.True(Saw(Ann, "ChatPreviousListSingleReceived:" & UID))
        Dim PC As clsPreviousChat = Shop.PreviousChats(UID)
        Assert.Equal("Nina Cole", PC.VisitorName)
        Assert.Equal("Ann Lee", PC.TakenByUser)

        ' Fetching the full list keeps the instance that came with the single record.
        Assert.Same(PC, PreviousChatOf(Ann, Shop, UID))
        Assert.Contains(UID, Shop.PreviousChats.ToListForDay(Today).Select(Function(P) P.ChatUID))
        ' The seed day also holds a missed chat.
        Assert.True(Shop.PreviousChats("c-1002").Missed)
        Ann.GetPreviousChat(Shop, PC)
        Assert.True(Saw(Ann, "ChatPreviousReceived:" & UID))
        ' GetPreviousChat fills the record's chat lines; the visitor's and the operator's lines
        ' keep their sides.
        Assert.True(PC.ChatDetailReceived)
        Assert.Contains(PC.Chat.ChatLines, Function(L) L.Text = "Can I pay by invoice?" AndAlso Not L.IsOperator)
        Assert.Contains(PC.Chat.ChatLines, Function(L) L.Text = "Yes, for orders over 100." AndAlso L.IsOperator)

        ' An administrator deletes it, and it leaves the lists.
        Ann.DeleteChats(Shop, UID)
        Assert.True(Saw(Ann, "ChatUIDDeleted:" & UID))
        Assert.Null(Shop.PreviousChats(UID))
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        Bob.DeleteChats(Bob.Sites("1"), "c-1001")
        ' Bob is not an administrator, so his delete is answered with an error and no deletion.
        Assert.True(Saw(Bob, "UserErrorMessageReceived", Part:="administrator"))
    End Sub

    <Fact>
    Public Sub AVisitorsEarlierChatsAreFoundByNameAndMaybeByAddress()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        ' The third argument gives the visitor an address, which can match earlier chats whose
        ' name differs.
        Dim V As ChatServer.clsPlayedVisitor = Stand.VisitorArrive("1", "vera", "203.0.113.10")
        Dim CV As clsChattingVisitor = ChatOf(Ann, Stand.VisitorChat(V.Number))
        Assert.Equal("vera", CV.VisitorUsername)
        Ann.GetPreviousChatsForVisitor(CV)
        Assert.True(CV.PreviousChatsRequested)
        ' The three earlier chats arrive later, so the test polls.
        Assert.True(Eventually(Function() CV.PreviousChats.Count = 3))
        Assert.False(CV.PreviousChats("c-1001").PossiblePreviousChat)
        Assert.False(CV.PreviousChats("c-1003").PossiblePreviousChat)
        ' Only the address is the same: maybe the same visitor.
        Assert.True(CV.PreviousChats("c-1004").PossiblePreviousChat)
        ' The visitor's earlier chat is the site's own record, not a copy.
        Assert.Same(Ann.Sites("1").PreviousChats("c-1001"), CV.PreviousChats("c-1001"))
    End Sub

    <Fact>
    Public Sub ASearchFindsTheChatOrNothingOrSaysWhyNot()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Shop As clsSite = Ann.Sites("1")
        Assert.True(Ann.ChatSearch(Shop, Today.AddDays(-30), Today, "ORDER 1234"))
        Assert.True(Saw(Ann, "ChatSearchReceived:1"))
        ' The hit is marked IsFromSearch, and the running flag is cleared once results are in.
        Assert.Equal("c-1001", Shop.ChatSearchResults.Single.ChatUID)
        Assert.True(Shop.ChatSearchResults.Single.IsFromSearch)
        Assert.False(Shop.ChatSearchRunning)

        Ann.ChatSearch(Shop, Today.AddDays(-30), Today, "order zebra")
        Assert.True(Saw(Ann, "ChatSearchReceived:1", 2))
        ' A search that finds nothing gives an empty result and no error text.
        Assert.Empty(Shop.ChatSearchResults)
        Assert.Equal("", Shop.ChatSearchLastError)

        Ann.ChatSearch(Shop, Today, Today.AddDays(-1), "order")
        Assert.True(Saw(Ann, "ChatSearchReceived:1", 3))
        ' A range whose end is before its start gives an error text rather than results.
        Assert.Contains("ends before it starts", Shop.ChatSearchLastError)
    End Sub

    <Fact>
    Public Sub CannedResponsesAreAddedChangedAndDeleted()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Canned As clsCannedResponses = Ann.CannedResponses
        Assert.True(Canned.Received)
        Assert.True(Ann.GetCannedResponsesAfterLoginEnabled)
        Assert.Equal("Hello", Canned.Root.Children.First.Children.Single.Subject)
        Assert.Equal("Lunch", Canned.MyRoot.Children.Single.Subject)

        ' ParentID "9999" with IsMyCanned set puts the response in Ann's own folder.
        Dim Mine As New clsCannedResponse With {.Subject = "Bye", .Response = "Goodbye!", .ParentID = "9999", .IsMyCanned = True}
        Dim ID As Integer = Ann.CannedResponseAddOnServer(Mine)
        ' The server's new ID is returned as a number and written back into the response as text.
        Assert.Equal(21, ID)
        Assert.Equal("21", Mine.ID)
        Assert.Contains(Mine, Canned.MyRoot.Children)
        Mine.Response = "See you!"
        Ann.CannedResponseUpdateOnServer(Mine)
        ' Deleting "20" returns 0.
        Assert.Equal(0, Ann.CannedResponseDeleteOnServer("20"))
        ' An editor of the shared responses adds one to the shared folder chosen.
        Dim Everyones As New clsCannedResponse With {.Subject = "Returns", .Response = "Returns are free.", .ParentID = "2"}
        Assert.Equal(22, Ann.CannedResponseAddOnServer(Everyones))
        ' A shared response keeps the folder chosen and stays out of Ann's own responses.
        Assert.Equal(("2", False), (Everyones.ParentID, Everyones.IsMyCanned))

        ' What the server keeps now; a held response stays the same object.
        Ann.GetCannedResponses()
        ' Reloading updates held responses in place: Mine still holds the text it was updated
        ' with, and "20" is gone.
        Assert.Same(Mine, Canned.ResponseFromID("21"))
        Assert.Equal("See you!", Mine.Response)
        Assert.Null(Canned.ResponseFromID("20"))

        ' Another operator sees the shared one but not Ann's own, and has not the right to change any.
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        ' Ann's own response is not sent to Bob, while the shared one is.
        Assert.Null(Bob.CannedResponses.ResponseFromID("21"))
        Assert.NotNull(Bob.CannedResponses.ResponseFromID("22"))
        Assert.True(Bob.CannedResponseAddOnServer(New clsCannedResponse With {.Subject = "Mine"}) <= 0)
        ' Without the right to edit shared responses, adding returns 0 or less, deleting returns
        ' -1, and an error message follows.
        Assert.Equal(-1, Bob.CannedResponseDeleteOnServer("3"))
        Assert.True(Saw(Bob, "UserErrorMessageReceived", Part:="shared"))
    End Sub

    <Fact>
    Public Sub ADocumentIsSavedListedFetchedAndDeleted()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        ' The seed data gives Ann one uploaded document.
        Assert.Equal("price-list.txt", Ann.UserUploadedFiles.List.Single.FileName)
        Dim FileName As String = Path.Combine(Path.GetTempPath, "opening-hours.txt")
        File.WriteAllText(FileName, "Open 9 to 5")
        Try
            Dim URL As String = Ann.DocumentSaveOnServer(FileName)
            Assert.StartsWith("http://127.0.0.1:", URL)
            Dim F As clsUserUploadedFile = Ann.UserUploadedFiles.DocumentFromURL(URL)
            Assert.Equal("opening-hours.txt", F.FileName)
            ' "Open 9 to 5" is 11 single-byte characters, so Size is 11.
            Assert.Equal(11, F.Size)
            Assert.True(Saw(Ann, "DocumentUploaded:opening-hours.txt"))
            ' DocumentGetInfo returns the same instance that the list holds.
            Assert.Same(F, Ann.DocumentGetInfo(F.HashedFileName & "&isop=true"))

            Ann.DocumentGet(F.HashedFileName)
            Assert.True(Saw(Ann, "DocumentDownloaded:opening-hours.txt"))
            ' DocumentGet fills the record's Contents, which raises DocumentDownloaded.
            Assert.Equal("Open 9 to 5", Encoding.UTF8.GetString(F.Contents))
            Dim Got As New MemoryStream
            Assert.True(Ann.DownloadFile(URL, Got))
            Assert.Equal("Open 9 to 5", Encoding.UTF8.GetString(Got.ToArray))

            Ann.DocumentPin(F)
            Assert.True(F.Pinned)
            ' After deletion the document leaves the list, its info lookup fails, and downloads
            ' fail.
            Assert.Equal("OK", Ann.DocumentDelete(F.HashedFileName))
            Assert.Null(Ann.UserUploadedFiles.DocumentFromURL(URL))
            Assert.Null(Ann.DocumentGetInfo(F.HashedFileName))
            Assert.False(Ann.DownloadFile(URL, New MemoryStream))
        Finally
            File.Delete(FileName)
        End Try
    End Sub

    <Fact>
    Public Sub ASingleUseDocumentServesTheVisitorOnceAndOnlyItsOwnerDeletesIt()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim FileName As String = Path.GetTempFileName
        Try
            ' True makes the document single use.
            Dim URL As String = Ann.DocumentSaveOnServer(FileName, True)
            Dim Hash As String = Ann.UserUploadedFiles.DocumentFromURL(URL).HashedFileName
            ' An operator's fetch does not use it up; the visitor's does.
            Assert.True(Ann.DownloadFile(URL & "&isop=true", New MemoryStream))
            ' The first download without "&isop=true" uses the document up, so a second one fails.
            Assert.True(Ann.DownloadFile(URL, New MemoryStream))
            Assert.False(Ann.DownloadFile(URL, New MemoryStream))
            Assert.Null(Ann.DocumentGetInfo(Hash))
            ' Once used up, the document is hidden from visitors but operators can still see its
            ' info.
            Assert.NotNull(Ann.DocumentGetInfo(Hash & "&isop=true"))

            Dim Bob As clsServer = LogIn("bob", "bob-pass")
            ' Errors come back as text beginning "Error [", not as exceptions.
            Assert.StartsWith("Error [Only who uploaded", Bob.DocumentDelete(Hash))
            Assert.StartsWith("Error [", Bob.DocumentSaveOnServer(FileName & ".missing"))
        Finally
            File.Delete(FileName)
        End Try
    End Sub

    <Fact>
    Public Sub DayTotalsCountTheVisitsAndChats()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Shop As clsSite = Ann.Sites("1")
        Ann.GetDaySummary(Shop)
        Assert.True(Saw(Ann, "SiteUpdated:1"))
        Dim T As clsDayTotals = Shop.TotalsToday
        Assert.Same(T, Shop.TotalsForDate(Today))
        ' These are the seed day's counts, in the order of the fields listed.
        Assert.Equal({3, 2, 9, 1, 2, 1, 5}, {T.NoVisitorsToday, T.NoNewVisitorsToday, T.NoPageViews, T.NoProspects, T.NoChatRequests, T.NoChatsMissed, T.AverageRating})
        Assert.Equal({2, 1}, {Shop.TotalsForDate(Today.AddDays(-1)).NoVisitorsToday, Shop.TotalsForDate(Today.AddDays(-1)).NoChatRequests})
        ' The day list covers 29 days, yesterday among them.
        Assert.Equal(29, Shop.TotalsByDay.Count)

        ' A chat that closes counts at once, as does a visitor who comes, with each page seen.
        CloseChat("t-2", "Nina Cole", "Hi", "Hello")
        Stand.VisitorPage(Stand.VisitorArrive("1", "Eve").Number, "https://shop.example/")
        Ann.GetDaySummary(Shop)
        Assert.True(Saw(Ann, "SiteUpdated:1", 2))
        ' Asking again updates today's totals in place rather than replacing them.
        Assert.Same(T, Shop.TotalsToday)
        ' The chat closed just now counts as a request, and its rating of 3 pulls the average down
        ' from 5 to 4; the new visitor adds one visitor and one page view.
        Assert.Equal(3, T.NoChatRequests)
        Assert.Equal(4, T.AverageRating)
        Assert.Equal((4, 10), (T.NoVisitorsToday, T.NoPageViews))

        ' The month so far (before today) and last month to this day agree with the days.
        Ann.GetMonthSummary(Shop)
        Assert.True(Saw(Ann, "SiteUpdated:1", 3))
        Dim MonthStart As New Date(Today.Year, Today.Month, 1)
        ' Today's day number is clamped to last month's length: on 31 March, with 28 days in
        ' February, the last month's end is 1 February plus 27 days, 28 February.
        Dim LastMonthEnd As Date = MonthStart.AddMonths(-1).AddDays(Math.Min(Today.Day, Date.DaysInMonth(MonthStart.AddMonths(-1).Year, MonthStart.AddMonths(-1).Month)) - 1)
        ' This month's totals stop before today, so today's chats are left out of the sum.
        Assert.Equal(Shop.TotalsByDay.Where(Function(D) D.ForDate >= MonthStart AndAlso D.ForDate < Today).Sum(Function(D) D.NoChatRequests), Shop.TotalsThisMonth.NoChatRequests)
        Assert.Equal(Shop.TotalsByDay.Where(Function(D) D.ForDate >= MonthStart.AddMonths(-1) AndAlso D.ForDate <= LastMonthEnd).Sum(Function(D) D.NoVisitorsToday), Shop.TotalsLastMonthToCurrentDay.NoVisitorsToday)
    End Sub

    <Fact>
    Public Sub AVisitListForADayWithItsDetail()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Shop As clsSite = Ann.Sites("1")
        Ann.GetVisitList(Shop, Today)
        Assert.True(Saw(Ann, "VisitListReceived:1"))
        Dim Day As clsVisitListForDate = Shop.VisitListForDate(Today)
        ' The day's visits come in VisitID order, and visit 501 is first.
        Assert.Equal({501, 502, 503}, Day.Visits.Select(Function(V) V.VisitID))
        Dim Visit As clsVisitList = Day.Visits(0)
        Assert.Equal(4, Visit.PagesSeen)
        Assert.Equal("?q=walking+shoes", Visit.ReferrerQuery)
        Assert.Equal(1, Day.CountForAlertType(1))

        Ann.GetVisitDetailForVisitList(Shop, Visit)
        Assert.True(Saw(Ann, "VisitListDetailUpdated:501"))
        Assert.Equal({"Home", "Shoes", "Basket", "Checkout"}, Visit.VisitDetail.PagesViewed.Select(Function(P) P.PageName))
        ' Each page keeps its own status; the last page of visit 501 has status 500.
        Assert.Equal(500, Visit.VisitDetail.PagesViewed.Last.PageStatus)
        Assert.Equal("LS1 1AA", Visit.VisitDetail.FormVariables.Single.FieldValue)
        ' The session's start in the detail matches the visit's date.
        Assert.Equal(Visit.VisitDate, Visit.VisitDetail.SessionStarted)

        ' The web service the server handed over gives the same list; the held visits stay.
        Ann.GetVisitListViaWebService(Shop, Today)
        Assert.True(Saw(Ann, "VisitListReceived:1", 2))
        ' Reloading through the web service keeps the held visit and its detail flag.
        Assert.Same(Visit, Day.Visits(0))
        Assert.True(Visit.VisitDetailUpdated)
        Ann.GetVisitListViaWebService(Shop, Today.AddDays(-1))
        Assert.True(Saw(Ann, "VisitListReceived:1", 3))
        ' Another day gets its own list.
        Assert.Equal(2, Shop.VisitListForDate(Today.AddDays(-1)).Visits.Count)

        ' Visit lists need the right to view reports.
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        Bob.GetVisitList(Bob.Sites("1"), Today)
        Assert.True(Saw(Bob, "UserErrorMessageReceived", Part:="visit lists"))
        ' After the refusal the site's running flag is cleared, so no request is left waiting.
        Assert.True(Eventually(Function() Not Bob.Sites("1").VisitListsRunning))
    End Sub

    <Fact>
    Public Sub AReportsResultsAreCountedFromTheChats()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        ' The seed data gives three reports; the report named "Chats by day" is the default.
        Assert.Equal(3, Ann.UserReports.Count)
        Assert.Equal("Chats by day", Ann.UserReports.DefaultReport.Name)
        Dim R As clsUserReport = Ann.UserReports.ReportForID(2)
        ' The site and the date range are set on the report before it runs.
        R.ExecuteSiteKey = "1"
        R.ExecuteFromDate = Today.AddDays(-30)
        R.ExecuteToDate = Today
        Ann.GetReportResults(R)
        Assert.True(Saw(Ann, "ReportReceived:2"))
        Dim RS As clsUserReportResultSet = R.ResultsForSiteKey("1")
        Assert.Same(R, RS.ThisReport)
        ' RequestingData is cleared once results have arrived.
        Assert.False(R.RequestingData)
        Assert.Equal({"Operator", "Chats", "AverageRating"}, Enumerable.Range(0, RS.ColumnCount).Select(Function(I) RS.ColumnNames(I)))
        Assert.Equal(2, RS.LinesCount)
        ' After SplitLine(1) the values read next come from that line: Ann Lee, 2 chats, rating 5.
        Assert.True(RS.SplitLine(1))
        Assert.Equal(("Ann Lee", 2, 5), (RS.LineStringValue(0), RS.LineIntegerValue(1), RS.LineIntegerValue(2)))
        Assert.True(RS.ColumnTotal(1))

        ' Visits by day is for the shop only.
        Dim Visits As clsUserReport = Ann.UserReports.ReportForID(3)
        Visits.ExecuteSiteKey = "2"
        Ann.GetReportResults(Visits)
        Assert.True(Saw(Ann, "ReportReceived:3"))
        ' A report not offered for site "2" gives an error and no data, not an exception.
        Assert.Contains("not available", Visits.ResultsForSiteKey("2").LastError)
        Assert.False(Visits.ResultsForSiteKey("2").HasData)
    End Sub

    <Fact>
    Public Sub TheNewsArrives()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Ann.GetNews()
        Assert.True(Saw(Ann, "NewsUpdated"))
        ' The articles keep the order the server sends.
        Assert.Equal({"Transcripts by text message", "Planned maintenance"}, Ann.NewsFeed.Articles.Select(Function(A) A.TitleText))
        Assert.True(Ann.NewsFeed.HasUnRead)
        ' Seed dates are moved with today, so this article is two days old at 9:00.
        Assert.Equal(Today.AddDays(-2).AddHours(9), Ann.NewsFeed.Articles(0).PublishedDate)
    End Sub

    <Fact>
    Public Sub ATicketAndATranscriptFromAPreviousChat()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim PC As clsPreviousChat = PreviousChatOf(Ann, Ann.Sites("1"), "c-1001")
        PC.Ticket.Subject = "Late order"
        PC.Ticket.Category = "Orders"
        PC.ContactTelephone = "0113 496 0000"
        PC.Chat.Notes = "Call after five"
        Ann.SendTicket(PC)
        ' Tickets are numbered as they are raised, and raising one also resends the chat's single
        ' record.
        Assert.True(Saw(Ann, "UserMessageReceived:Ticket 1 raised: Late order"))
        Assert.True(Saw(Ann, "ChatPreviousListSingleReceived:c-1001"))
        ' The server keeps the contact details and notes with the chat: read back, they return.
        PC.ContactTelephone = ""
        PC.Chat.Notes = ""
        Ann.GetPreviousChat(PC.Site, PC)
        Assert.True(Saw(Ann, "ChatPreviousReceived:c-1001"))
        Assert.Equal(("0113 496 0000", "Call after five"), (PC.ContactTelephone, PC.Chat.Notes))

        Dim Other As clsPreviousChat = PreviousChatOf(Ann, Ann.Sites("2"), "c-2001")
        Other.Ticket.Subject = "Login"
        Ann.SendTicket(Other)
        ' Site "2" does not allow tickets, so the request is refused with a message.
        Assert.True(Saw(Ann, "UserErrorMessageReceived:Tickets are not enabled for this site."))

        Ann.SendTranscriptPreviousChat(PC, "vera at home", "", "Your chat", False, False)
        ' A recipient that is not an e-mail address is refused with an error before anything is
        ' sent.
        Assert.True(Saw(Ann, "UserErrorMessageReceived", Part:="not an e-mail address"))
        Ann.SendTranscriptPreviousChat(PC, "vera@mail.example", "", "Your chat", False, True)
        ' The outbox entry gives the recipient, the subject, the line count and the PDF form.
        Assert.True(Eventually(Function() Stand.Outbox.Contains("To vera@mail.example: Your chat (3 lines, PDF)")))

        ' A ticket from a live chat, as the ticket window makes it (Chat set, no ChatUID); the chat's record keeps its details.
        Dim CV As clsChattingVisitor = ChatOf(Ann, Stand.VisitorChat(Stand.VisitorArrive("1", "Nina Cole").Number))
        Ann.StartChat(CV)
        Assert.True(Eventually(Function() CV.TalkingToMe))
        ' A ticket for a live chat carries the chat itself and no ChatUID.
        Dim Live As New clsPreviousChat With {.Site = CV.Site, .Chat = CV.Chat, .ContactTelephone = "0113 496 0001"}
        Live.Ticket.Subject = "Call back"
        Ann.SendTicket(Live)
        Assert.True(Saw(Ann, "UserMessageReceived:Ticket 2 raised: Call back"))
        Ann.EndChat(CV)
        ' The contact number given with the ticket is still on the chat's record after it closes.
        Assert.True(Eventually(Function() Ann.Sites("1").PreviousChats(CV.ChatUID).ContactTelephone = "0113 496 0001"))
    End Sub

    <Fact>
    Public Sub ServerStatusAndLogAreForItsAdministrators()
        Dim Ann As clsServer = LogIn("ann", "ann-pass")
        Dim Bob As clsServer = LogIn("bob", "bob-pass")
        Ann.SuperAdminRequestServerStatus()
        Assert.True(Saw(Ann, "ServerStatusReceived"))
        Dim Status As clsServerStatus = Ann.ServerStatus
        ' The status carries the server's identity, the connected users (Ann and Bob) and today's
        ' counts.
        Assert.Equal(("Chat Server", "19.4.420", "CS-0042-7781", 2), (Status.Application, Status.Build, Status.SerialNumber, Status.UsersConnected))
        Assert.Equal((3, 10), (Status.ChatsToday, Status.PageViews))
        Assert.Equal({"shop.example", "help.example"}, Status.Sites.Select(Function(S) S.Domain))

        Ann.SuperAdminRequestLog()
        ' The initial log already holds Bob's login, since Bob logged in before the request.
        Assert.True(Saw(Ann, "ServerLogInitialReceived:", Part:="bob logged in."))
        Ann.SuperAdminRequestGEOIPUpdate()
        Assert.True(Saw(Ann, "ServerLogReceived:", Part:="GeoIP data reloaded by ann."))
        ' Reloading the GeoIP data adds a log line and sends the status again.
        Assert.True(Saw(Ann, "ServerStatusReceived", 2))

        Bob.SuperAdminRequestServerStatus()
        ' Bob is not an administrator, so his status request is refused with an error.
        Assert.True(Saw(Bob, "UserErrorMessageReceived", Part:="administrators"))
        Bob.Disconnect(False)
        ' Ann's live log shows Bob logging out.
        Assert.True(Saw(Ann, "ServerLogReceived:", Part:="bob logged out."))
    End Sub
End Class
