' Tests of the previous-chat day lists, totals and tag filter the site view is built from.
Imports Xunit

Public Class HistoryTests
    Private ReadOnly Day As New Date(2024, 5, 6)

    Private Function DayOfChats() As dctPreviousChats
        Dim Site As New clsSite With {.ChatSLAWarning = 30}
        Dim Chats As New dctPreviousChats
        For Each P In {
            New clsPreviousChat With {.ChatUID = "a", .Site = Site, .StartDate = Day.AddHours(10), .EndDate = Day.AddHours(10.5), .TakenByUser = "Ann, Bob", .TakenByDept = "Sales", .Skills = "French", .VisitorName = "Vic", .Rating = 5, .SentimentScore = 65, .WaitedForSeconds = 20, .Tags = New List(Of String) From {"vip"}},
            New clsPreviousChat With {.ChatUID = "b", .Site = Site, .StartDate = Day.AddHours(9), .TakenByUser = "Bob", .TakenByDept = "Support", .VisitorName = "Vic", .SentimentScore = 55, .WaitedForSeconds = 40},
            New clsPreviousChat With {.ChatUID = "c", .Site = Site, .StartDate = Day.AddHours(11), .Missed = True, .VisitorName = "Carl", .WaitedForSeconds = 300},
            New clsPreviousChat With {.ChatUID = "d", .Site = Site, .StartDate = Day.AddDays(-1), .TakenByUser = "Ann", .Rating = 3, .Tags = New List(Of String) From {"old"}}}
            Chats.Dictionary.Add(P.ChatUID, P)
        Next
        Return Chats
    End Function

    ''' <summary>
    ''' Chats a, b and c start on Day and d on the day before, so each per-day query here is
    ''' expected to leave d out.
    ''' </summary>
    <Fact>
    Public Sub DayListsAndTotalsCountOnlyThatDay()
        Dim Chats = DayOfChats()
        ' At 15:00 on Day the list holds Day's chats ordered by start time: b at 9:00, a at 10:00,
        ' then c at 11:00.
        Assert.Equal({"b", "a", "c"}, Chats.ToListForDay(Day.AddHours(15)).Select(Function(P) P.ChatUID))
        Assert.Equal(3, Chats.CountForDate(Day))
        Assert.Equal(1, Chats.CountMissedNotHandledForDate(Day))
        ' Marking the missed chat handled takes it out of this count; it still counts among the
        ' day's chats.
        Chats("c").MissedChatHandled = True
        Assert.Equal(0, Chats.CountMissedNotHandledForDate(Day))
        Assert.Null(Chats("none"))
        ' Waits of taken chats only; on time = within the site's SLA warning.
        Assert.Equal(30, Chats.AverageWaitSecondsForDate(Day))
        ' The site's warning is 30 s, so a at 20 s is on time and b at 40 s is not, giving 1.
        Assert.Equal(1, Chats.PickedUpOnTime(Day))
    End Sub

    <Fact>
    Public Sub NameListsSplitMultipleNamesAndFilterByUser()
        Dim Chats = DayOfChats()
        ' "Ann, Bob" on chat a is split into two names, so Ann is counted for a and Bob for a and
        ' b.
        Dim Ops = Chats.OperatorNames(Day)
        Assert.Equal({"Ann", "Bob"}, Ops.Select(Function(N) N.Text))
        Assert.Equal(2, Ops(1).Count)
        ' Bob took 2 of Day's 3 chats: 2 / 3 rounds to 67%.
        Assert.Equal("2 (67%)", Ops(1).JustStats)
        ' Skills join the departments in this list, and the names come out sorted; chat c has no
        ' department and adds nothing.
        Assert.Equal({"French", "Sales", "Support"}, Chats.DepartmentNames(Day).Select(Function(N) N.Text))
        ' Vic has two chats but is listed once.
        Assert.Equal({"Carl", "Vic"}, Chats.VisitorNames(Day, "").Select(Function(N) N.Text))
        ' Ratings highest first, "0" = not rated; sentiments in the list view's bands.
        Assert.Equal({"5", "0"}, Chats.Ratings(Day, "").Select(Function(N) N.Text))
        ' Scores 65 and 55 fall in the Positive and Neutral bands and c has no score; the test
        ' expects the band names in alphabetical order.
        Assert.Equal({"Neutral", "None", "Positive"}, Chats.Sentiments(Day, "").Select(Function(N) N.Text))
        ' Only chat a names Ann among its takers, so the filter "ann" leaves only its rating; the
        ' match ignores case.
        Assert.Equal({"5"}, Chats.Ratings(Day, "ann").Select(Function(N) N.Text))
        Assert.True(Chats("a").ContainsTakenByName("bob"))
        ' A taker matches only as a whole name: "Bo" is a prefix of Bob and fails.
        Assert.False(Chats("a").ContainsTakenByName("Bo"))
        Assert.Equal("Sales, French", Chats("a").DepartmentAndSkills)
        ' Hours 10 and 10.5 on Day give the start and end times.
        Assert.Equal("10:00 - 10:30", Chats("a").FromAndToDate)
    End Sub

    <Fact>
    Public Sub TagFilterCountsTagsAndKeepsNoTagExclusive()
        Dim Chats = DayOfChats()
        Dim Tags As New colPreviousChatTags
        Tags.Update(Chats, Day)
        ' "" stands for chats without tags, here b and c; chat d's "old" is on another day, so it
        ' gets no entry.
        Assert.Equal({"", "vip"}, Tags.Select(Function(T) T.Tag))
        Assert.Equal(2, Tags("").Count)
        Assert.Null(Tags("old"))
        Tags("vip").IsSelected = True
        ' A second Update keeps the selection made since the first.
        Tags.Update(Chats, Day)
        Assert.Equal({"vip"}, Tags.SelectedTags)
        Tags("").IsSelected = True
        ' Selecting "no tag" clears the other selections, so "vip" drops out.
        Tags.SelectNoTags()
        Assert.True(Tags.NoTagSelected)
        Assert.Equal({""}, Tags.SelectedTags)
        Tags.DeselectNoTags()
        Assert.Empty(Tags.SelectedTags)
    End Sub
End Class
