' Tests of canned responses, suggestions, uploaded files, reports and news: the lookups and stored formats.
Imports Xunit

Public Class ContentTests
    ''' <summary>
    ''' Listed out of order, with 3 before its parent 2 and the root 1. Response 9999 heads the
    ''' personal responses and has child 10.
    ''' </summary>
    Private Shared Function Canned() As clsCannedResponses
        Dim C As New clsCannedResponses
        C.Responses.AddRange({
            New clsCannedResponse With {.ID = "3", .ParentID = "2", .Subject = "Opening hours?", .Response = "We open at 9", .Keywords = "hours,open", .SiteKeys = "1,2"},
            New clsCannedResponse With {.ID = "1", .IsRoot = True, .Subject = "All"},
            New clsCannedResponse With {.ID = "2", .ParentID = "1", .Subject = "Shop"},
            New clsCannedResponse With {.ID = "4", .ParentID = "1", .Subject = "_refund", .Response = "Refunds take 5 days", .Attachments = "h1,h2"},
            New clsCannedResponse With {.ID = "9999", .IsMyCanned = True, .Subject = "Mine"},
            New clsCannedResponse With {.ID = "10", .ParentID = "9999", .IsMyCanned = True, .Response = "Hello there"}})
        ' BuildTree has to run before Root, MyRoot, Children or the parent-first order can be
        ' used.
        C.BuildTree()
        Return C
    End Function

    <Fact>
    Public Sub CannedTreeLinksParentsFirstAndDeletes()
        Dim C = Canned()
        Assert.Equal("1", C.Root.ID)
        Assert.Equal("9999", C.MyRoot.ID)
        ' After BuildTree the list runs parents before children: the shared tree 1, 2, 3, 4, then
        ' the personal tree 9999, 10.
        Assert.Equal({"1", "2", "3", "4", "9999", "10"}, C.Responses.Select(Function(R) R.ID))
        Assert.Same(C.ResponseFromID("3"), C.ResponseFromID("2").Children.Single)
        ' The search looks through the Response text of the children: "at 9" is in child 3 of
        ' response 2, and response 4 has no such child.
        Assert.True(C.ResponseFromID("2").ContainsChildrenContains("at 9"))
        Assert.False(C.ResponseFromID("4").ContainsChildrenContains("at 9"))
        ' Deleting response 3 removes it both from its parent's Children and from ResponseFromID.
        C.DeleteForID("3")
        Assert.False(C.ResponseFromID("2").HasChildren)
        Assert.Null(C.ResponseFromID("3"))
    End Sub

    <Fact>
    Public Sub CannedLookupsMatchTextFilesSitesAndKeywords()
        Dim C = Canned()
        ' The text is trimmed and compared without case. With True, the personal response 10
        ' matches, but shared response 3 does not match its own text.
        Assert.Equal("10", C.ResponseForText(" hello THERE", True).ID)
        Assert.Null(C.ResponseForText("We open at 9", True))
        ' The file name is matched without case against the comma-separated Attachments "h1,h2".
        Assert.Equal("4", C.ResponseForFileName("H2").ID)
        Dim Line As New clsChatLine(Now) With {.Text = "opening hours"}
        ' "opening hours" matches the subject "Opening hours?", and site key 2 is in "1,2". Site 5
        ' is not listed, so that lookup gives Nothing.
        Assert.Equal("3", C.ResponseMatchingSubjectForChatLine(Line, New clsSite With {.SiteKey = "2"}).ID)
        Assert.Null(C.ResponseMatchingSubjectForChatLine(Line, New clsSite With {.SiteKey = "5"}))
        ' The prefix "_" and the rest "REF" match "_refund" without case.
        Assert.Equal({"4"}, C.ListStartingWith("_", "REF").Select(Function(R) R.ID))
        Assert.Empty(C.ListStartingWith("_", "zzz"))
        ' "hou" finds response 3 through the start of its keyword "hours".
        Assert.Equal({"3"}, C.ListContainingKeywordsBeginningWith("hou").Select(Function(R) R.ID))
        Dim R3 = C.ResponseFromID("3")
        Assert.True(R3.ContainsKeywords(New List(Of String) From {"price", "HOURS"}))
        ' ContainsKeywords needs any one keyword to match, ContainsAllKeywords needs every one,
        ' and "price" is not a keyword of response 3.
        Assert.False(R3.ContainsAllKeywords(New List(Of String) From {"price", "hours"}))
        ' Response 4 has no SiteKeys, so it is available for any site.
        Assert.True(C.ResponseFromID("4").AvailableForSite("7"))
    End Sub

    <Fact>
    Public Sub SentCountsAndSuggestionsSurviveTheirStoredText()
        Dim C = Canned()
        C.ResponseFromID("3").SentCount = 2
        C.ResponseFromID("3").SentLast = New Date(2024, 5, 6, 14, 3, 0)
        Dim Data = C.SentCountData
        Assert.DoesNotContain("|", Data)
        Dim Loaded = Canned()
        ' Loading the data into a fresh tree restores the count and the date by ID, and a response
        ' that was never sent stays at 0.
        Loaded.SentCountData = Data
        Assert.Equal(2, Loaded.ResponseFromID("3").SentCount)
        Assert.Equal(New Date(2024, 5, 6, 14, 3, 0), Loaded.ResponseFromID("3").SentLast)
        Assert.Equal(0, Loaded.ResponseFromID("4").SentCount)

        Dim S As New clsChatSuggestions
        ' After the round trip through Storage, a CRLF inside an item comes back as LF, and a
        ' typed "\n" stays as it is.
        S.Items.AddRange({"two" & vbCrLf & "lines \n", "plain"})
        Dim Again As New clsChatSuggestions With {.Storage = S.Storage}
        Assert.Equal({"two" & vbLf & "lines \n", "plain"}, Again.Items)
        Again.Clear()
        Assert.Equal("", Again.Storage)
    End Sub

    <Fact>
    Public Sub UploadedFilesAreFoundByHashNameAndURL()
        Dim Files As New colUserUploadedFiles
        Dim OldOne As New clsUserUploadedFile With {.FileName = "a.pdf", .HashedFileName = "H1", .Dated = New Date(2024, 1, 1)}
        Dim NewOne As New clsUserUploadedFile With {.FileName = "A.PDF", .HashedFileName = "H2", .Dated = New Date(2024, 2, 1), .URL = "https://x/doc/2"}
        Files.List.AddRange({OldOne, NewOne})
        ' The hashed-name lookup ignores case and everything from "&" onward.
        Assert.Same(OldOne, Files.DocumentFromHashedFileName("h1&isop=true"))
        ' Both files are named a.pdf if case is ignored, and the lookup returns the newer one,
        ' dated February.
        Assert.Same(NewOne, Files.DocumentFromFileName("a.pdf"))
        Assert.Same(NewOne, Files.DocumentFromURL("https://x/doc/2"))
        ' A document.aspx address is matched through its f= value, H1.
        Assert.Same(OldOne, Files.DocumentFromURL("https://x/document.aspx?f=H1&isop=true"))
        Assert.Null(Files.DocumentFromHashedFileName("H3"))
        Assert.True(OldOne.CanPreview)
    End Sub

    <Fact>
    Public Sub ReportsPickDefaultAndFindByID()
        Dim Reports As New colUserReports
        Assert.Null(Reports.DefaultReport)
        Dim First As New clsUserReport With {.ID = 4, .ChartTypeName = "pie", .SiteKeys = "1"}
        Dim Marked As New clsUserReport With {.ID = 7, .IsDefault = True}
        Reports.List.Add(First)
        ' With no report marked IsDefault, the first report is the default. A marked report takes
        ' over once it is added.
        Assert.Same(First, Reports.DefaultReport)
        Reports.List.Add(Marked)
        Assert.Same(Marked, Reports.DefaultReport)
        Assert.Same(First, Reports.ReportForID(4))
        Assert.Null(Reports.ReportForID(5))
        Assert.Equal(clsUserReport.ChartTypes.Pie, First.ChartType)
        Assert.False(First.HasAccessToSitekey("2"))
        ' No results have been loaded, so the lookup gives Nothing.
        Assert.Null(First.ResultsForSiteKey("1"))
    End Sub

    ''' <summary>
    ''' Builds result XML with two Column sections, each giving Name, Type, Align and Total (where
    ''' "-1" is read as true), followed by one tab-separated Line element per row.
    ''' </summary>
    Private Shared Function ResultData(Lines As String()) As String
        Dim X As New clsXML
        For Each Col In {({"Day", "date", "0", "0"}), ({"Chats", "int", "1", "-1"})}
            X.XMLSectionStart("Column")
            X.Append(Col(0), "Name") : X.Append(Col(1), "Type") : X.Append(Col(2), "Align") : X.Append(Col(3), "Total")
            X.XMLSectionEnd("Column")
        Next
        For Each L In Lines
            X.Append(L, "Line")
        Next
        Return X.GetXML
    End Function

    <Fact>
    Public Sub ResultSetReadsLinesAndGroupsByDate()
        ' 2024-05-03 is a Friday; the 4th and 5th are a weekend; nothing on the 7th.
        Dim R As New clsUserReportResultSet With {.ThisReport = New clsUserReport With {.ChartLabelColumnName = "Day"},
            .Data = ResultData({"2024-05-03 00:00:00" & vbTab & "4", "2024-05-04 00:00:00" & vbTab & "9", "2024-05-06 00:00:00" & vbTab & "2", "2024-05-08 00:00:00" & vbTab & "6"})}
        Assert.True(R.HasData)
        Assert.Equal(2, R.ColumnCount)
        Assert.Equal(4, R.LinesCount)
        Assert.Equal("Chats", R.ColumnNames(1))
        Assert.Equal("int", R.ColumnTypes(1))
        Assert.Equal(1, R.ColumnAlign(1))
        Assert.True(R.ColumnTotal(1))
        Assert.False(R.ColumnAverage(1))
        Assert.True(R.SplitLine(2))
        Assert.Equal(New Date(2024, 5, 4), R.LineDateValue(0))
        Assert.Equal(9, R.LineIntegerValue(1))
        ' Column 5 of the current line does not exist, so it reads as "". There are only four
        ' lines, so SplitLine(5) fails.
        Assert.Equal("", R.LineStringValue(5))
        Assert.False(R.SplitLine(5))

        ' The daily set keeps Friday's 4 and leaves out Saturday's 9. It fills Tuesday the 7th
        ' with 0, giving 4, 2, 0, 6, which total 12.
        Dim Daily = R.CreateDateResultSet(0, False)
        Assert.Equal({4L, 2L, 0L, 6L}, Daily.List.Select(Function(I) I.Value))
        Assert.Equal(12L, Daily.TotalInteger)
        Assert.Same(Daily.List(2), Daily.MinimumItemInteger)
        Assert.Same(Daily.List(3), Daily.MaximumItemInteger)
        ' The weekly set starts its weeks on Monday and includes the weekend: 4 + 9 = 13 for the
        ' week of 29 April, and 2 + 6 = 8 for the week of 6 May.
        Dim Weekly = R.CreateDateResultSet(1, True)
        Assert.Equal({New Date(2024, 4, 29), New Date(2024, 5, 6)}, Weekly.List.Select(Function(I) I.Dated))
        Assert.Equal({13L, 8L}, Weekly.List.Select(Function(I) I.Value))
    End Sub

    <Fact>
    Public Sub NewsFeedParsesArticlesAndTracksWhatIsNew()
        Dim X As New clsXML
        For Each A In {({"n1", "Older", "2024-05-01 08:00:00"}), ({"n2", "Newer", "2024-05-05 08:00:00"})}
            X.XMLSectionStart("Article")
            X.Append(A(0), "ID") : X.Append(A(1), "Title") : X.Append(A(2), "Published")
            X.XMLSectionEnd("Article")
        Next
        Dim Feed As New clsNewsFeed
        ' A feed that has never been checked needs a refresh.
        Assert.True(Feed.NeedsRefresh)
        Feed.XML = X.GetXML
        Assert.Equal({"Older", "Newer"}, Feed.Articles.Select(Function(A) A.TitleText))
        Assert.Equal(New Date(2024, 5, 5, 8, 0, 0), Feed.Articles(1).PublishedDate)
        ' Checked on 3 May, so the article published on 5 May is unread. A check that old also
        ' needs a refresh.
        Feed.LastChecked = New Date(2024, 5, 3)
        Assert.True(Feed.HasUnRead)
        Assert.True(Feed.NeedsRefresh)
        Feed.LastChecked = Now
        Assert.False(Feed.HasUnRead)
        Assert.False(Feed.NeedsRefresh)
    End Sub
End Class
