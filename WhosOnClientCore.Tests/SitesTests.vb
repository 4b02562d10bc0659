' Tests of the derived members of sites, their totals, visit lists and current visitors.
Imports Xunit

' TrackingCode reads Globals.ThisServer, which any test constructing a clsServer replaces.
<Collection("Globals.ThisServer")>
Public Class SitesTests
    ''' <summary>
    ''' Day sets only the date, the chat requests and the new visitors, which are the fields the
    ''' weekday averages below read.
    ''' </summary>
    Private Shared Function Day(D As Date, Chats As Integer, NewVisitors As Integer) As clsDayTotals
        Return New clsDayTotals With {.ForDate = D, .NoChatRequests = Chats, .NoNewVisitorsToday = NewVisitors}
    End Function

    <Fact>
    Public Sub SitesWithoutTrackingCodeAndKeyList()
        Dim Sites As New dctSites
        ' HasCodeEmbedded marks a site that already has its tracking code, so a dictionary holding
        ' only such sites gives False and Nothing.
        Sites.Dictionary.Add("K1", New clsSite With {.SiteKey = "K1", .HasCodeEmbedded = True})
        Assert.False(Sites.AnySitesWithoutTrackingCode)
        Assert.Null(Sites.FirstSiteWithoutTrackingCode)

        Dim Second As New clsSite With {.SiteKey = "K2"}
        Sites.Dictionary.Add("K2", Second)
        Sites.Dictionary.Add("K3", New clsSite With {.SiteKey = "K3"})
        Assert.True(Sites.AnySitesWithoutTrackingCode)
        ' Both K2 and K3 lack code, and the test expects K2, the one added first.
        Assert.Same(Second, Sites.FirstSiteWithoutTrackingCode)
        ' The keys are joined by commas without spaces, in the order they were added.
        Assert.Equal("K1,K2,K3", Sites.SiteKeysCommaSeparated)
        Assert.Same(Second, Sites("K2"))
        ' An unknown key gives Nothing rather than an exception.
        Assert.Null(Sites("nope"))
    End Sub

    <Fact>
    Public Sub TrackingCodeFollowsGatewayPortsAndSecure()
        Dim Server As New clsServer
        Server.ServerLicence.GatewayAddress = "gw.test"
        Server.ServerLicence.GatewayPort = 8080
        Server.GatewayAddressSSL = "gw.test:8443"
        ' Site is never linked to Server here, yet the test expects its TrackingCode to use this
        ' Server's gateway settings.
        Dim Site As New clsSite With {.Domain = "shop.test"}

        Server.GatewayUsingStandardPorts = False
        ' On non-standard ports, Secure False gives http with GatewayAddress and GatewayPort,
        ' while Secure True takes GatewayAddressSSL whole, host and port.
        Assert.Contains("src=""http://gw.test:8080/", Site.TrackingCode(False, False))
        Assert.Contains("src=""https://gw.test:8443/", Site.TrackingCode(True, False))
        Assert.Contains("domain=shop.test", Site.TrackingCode(True, False))

        ' On standard ports the page's own scheme is used, whatever Secure says.
        Server.GatewayUsingStandardPorts = True
        ' On standard ports the src is scheme-relative ("//") and carries no port.
        Assert.Contains("src=""//gw.test/", Site.TrackingCode(True, False))
    End Sub

    <Fact>
    Public Sub TotalsPerDateWeekdayAndNavigation()
        ' 1, 8 and 15 January 2024 are Mondays; the 15th is the site's today and still running.
        Dim Site As New clsSite With {.SiteCurrentTime = #2024-01-15 10:00#}
        Site.TotalsByDay.AddRange({Day(#2024-01-01#, 2, 10), Day(#2024-01-02#, 50, 50), Day(#2024-01-08#, 4, 20), Day(#2024-01-15#, 100, 100)})

        Assert.Equal(#2024-01-15#, Site.SiteCurrentTime.Date)
        ' TotalsForDate compares only the date, so 17:30 on the 8th finds the entry for the 8th,
        ' at index 2.
        Assert.Same(Site.TotalsByDay(2), Site.TotalsForDate(#2024-01-08 17:30#))
        ' A date without an entry gives Nothing.
        Assert.Null(Site.TotalsForDate(#2024-01-03#))

        ' TotalsWeekDays is indexed by day of week, with 0 for Sunday and 1 for Monday.
        Dim Monday As clsDayTotals = Site.TotalsWeekDays(1)
        ' The Monday entries counted are the 1st (2 chats, 10 new visitors) and the 8th (4, 20),
        ' so the averages are (2+4)/2 = 3 and (10+20)/2 = 15; counting the 15th as well would give
        ' (2+4+100)/3 for chats.
        Assert.Equal(3, Monday.AverageChats)
        Assert.Equal(15, Monday.AverageNewVisitors)
        ' A weekday with no entries averages 0.
        Assert.Equal(0, Site.TotalsWeekDays(0).AverageChats)

        ' The checks are strict: nothing lies before the 1st, the earliest entry, and nothing
        ' after the 15th, the latest.
        Assert.False(Site.HasTotalsBeforeDate(#2024-01-01#))
        Assert.True(Site.HasTotalsBeforeDate(#2024-01-02#))
        Assert.True(Site.HasTotalsAfterDate(#2024-01-08#))
        Assert.False(Site.HasTotalsAfterDate(#2024-01-15#))
    End Sub

    <Fact>
    Public Sub CombineAddsBothTotalsOntoTheInstance()
        Dim Total As New clsDayTotals With {.NoVisitorsToday = 1}
        ' Combine adds both arguments onto the instance's own values, 1+10+5 = 16, and a field set
        ' in only one argument carries over.
        Total.Combine(New clsDayTotals With {.NoVisitorsToday = 10, .NoProspects = 2}, New clsDayTotals With {.NoVisitorsToday = 5, .NoChatsMissed = 1})
        Assert.Equal(16, Total.NoVisitorsToday)
        Assert.Equal(2, Total.NoProspects)
        Assert.Equal(1, Total.NoChatsMissed)
    End Sub

    <Fact>
    Public Sub SiteTextsFromAlertsProspectTypesAndDomain()
        Dim Site As New clsSite With {.Domain = "shop.test:81/a"}
        Site.Alerts.Add(New clsAlertItem With {.AlertNo = 3, .Name = "Pricing"})
        Assert.Equal("Pricing", Site.AlertDescription(3))
        ' An alert number with no entry gives "".
        Assert.Equal("", Site.AlertDescription(4))
        ' The input " Email;Phone,,Email" is split on both ";" and ",", trimmed, and its empty and
        ' repeated parts are dropped, leaving "Email, Phone".
        Assert.Equal("Email, Phone", Site.ProspectTypeHeadings(" Email;Phone,,Email"))
        ' The ":" and "/" characters become "_" so the domain can be used in a file name.
        Assert.Equal("shop.test_81_a", Site.DomainForFile)
        Site.DynamicInvites.Add(New clsDynamicInvite With {.Number = 1})
        ' A disabled invite does not count; one enabled invite makes invites available.
        Assert.False(Site.DynamicInvitesAvailable)
        Site.DynamicInvites.Add(New clsDynamicInvite With {.Number = 2, .IsEnabled = True})
        Assert.True(Site.DynamicInvitesAvailable)
    End Sub

    <Fact>
    Public Sub VisitListsPerDayAndVisitSearch()
        Dim Site As New clsSite
        Dim Day1 As New clsVisitListForDate
        Site.VisitLists.Add(#2024-01-08#, Day1)
        ' Lookups by date ignore the time of day, and a date without a list gives Nothing.
        Assert.True(Site.HasVisitListForDate(#2024-01-08 13:00#))
        Assert.Same(Day1, Site.VisitListForDate(#2024-01-08 13:00#))
        Assert.Null(Site.VisitListForDate(#2024-01-09#))

        Dim Visit As New clsVisitList With {.IP = "10.0.0.9", .DNS = "[notfound]", .ContactName = "Ann", .AlertNo = 2,
                                            .Referrer = "https://search.test/find?q=Red+Shoes"}
        Day1.Visits.AddRange({Visit, New clsVisitList With {.AlertNo = 2}, New clsVisitList})
        ' Two of the three visits have AlertNo 2.
        Assert.Equal(2, Day1.CountForAlertType(2))

        ' Setting Referrer splits the URL at "?": Referrer keeps the part before it, and
        ' ReferrerQuery keeps the rest, "?" included.
        Assert.Equal("https://search.test/find", Visit.Referrer)
        Assert.Equal("?q=Red+Shoes", Visit.ReferrerQuery)
        ' A DNS of "[notfound]" falls back to the IP, and the contact name follows in parentheses.
        Assert.Equal("10.0.0.9", Visit.DNSOrIP)
        Assert.Equal("10.0.0.9 (Ann)", Visit.DNSAndName)
        ' Filter entries arrive untrimmed and match any displayed field, in any case.
        Assert.True(Visit.Contains(" red+shoes"))
        ' "ann" matches ContactName "Ann" regardless of case.
        Assert.True(Visit.Contains("ann"))
        Assert.False(Visit.Contains("bags"))
    End Sub

    <Fact>
    Public Sub VisitorsByIPAndTheirTexts()
        Dim Visitors As New dctVisitors
        Dim First As New clsVisitor With {.GridKey = "1", .IP = "10.0.0.1", .DNS = "host.test", .LastPage = "/p?x=1"}
        Dim Bob As New clsVisitor With {.GridKey = "2", .IP = "10.0.0.1", .UserName = "Bob", .Chatting = True}
        Visitors.Dictionary.Add("1", First)
        Visitors.Dictionary.Add("2", Bob)

        ' Behind one address the user name decides; without a match the first visitor there is taken.
        Assert.Same(Bob, Visitors.VisitorFromIP("10.0.0.1", "bob"))
        Assert.Same(First, Visitors.VisitorFromIP("10.0.0.1", "Carl"))
        ' A different address gives Nothing even when the user name matches.
        Assert.Null(Visitors.VisitorFromIP("10.0.0.2", "Bob"))
        Assert.Null(Visitors("3"))

        ' Without a user name, NameAndDNS is the DNS alone; with one, the name comes first in
        ' parentheses, followed by the IP when there is no DNS.
        Assert.Equal("host.test", First.NameAndDNS)
        Assert.Equal("(Bob) 10.0.0.1", Bob.NameAndDNS)
        ' The query string, from "?" on, is dropped.
        Assert.Equal("/p", First.LastPageWithoutQueryString)
        ' Chatting decides the type first; otherwise VisitNumber does, with the default giving
        ' NewVisitor and 2 giving Returning.
        Assert.Equal(Globals.TextStrings.Chatting, Bob.VisitorTypeName)
        Assert.Equal(Globals.TextStrings.NewVisitor, First.VisitorTypeName)
        First.VisitNumber = 2
        Assert.Equal(Globals.TextStrings.Returning, First.VisitorTypeName)
    End Sub
End Class
