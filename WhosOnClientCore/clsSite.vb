' A monitored web site: its settings, current visitors, visit lists, totals and previous chats; one instance per SiteKey, updated in place.
Public Class clsSite
    ' SiteCurrentTime keeps running from the site time last received.
    Private SiteTimeOffset As TimeSpan = TimeSpan.Zero

    Public Property SiteKey As String = ""
    Public Property SiteName As String = ""
    Public Property Domain As String = ""
    Public Property Description As String = ""
    Public Property Paused As Boolean
    ''' <summary>Set when the site changed; the client clears it after redrawing.</summary>
    Public Property ISDirty As Boolean
    ''' <summary>True once the site's pages are seen to carry the tracking code.</summary>
    Public Property HasCodeEmbedded As Boolean
    Public Property StatsLastUpdated As Date

    Public Property ChatAllowEmoji As Boolean
    Public Property ChatAllowFileUpload As Boolean
    Public Property ChatDisableFileSend As Boolean
    ''' <summary>Waiting seconds after which a chat is shown as late (0 = off).</summary>
    Public Property ChatSLAWarning As Integer
    ''' <summary>Waiting seconds after which a chat is shown as very late (0 = off).</summary>
    Public Property ChatSLAError As Integer
    Public Property ChatTags As New List(Of String)
    Public Property ChatOnDemandFields As New List(Of clsChatSurveyField)
    Public Property ChatOnDemandFieldsEnabled As Boolean
    Public Property DynamicInvites As New List(Of clsDynamicInvite)
    Public Property SelectedInviteNo As Integer
    Public Property TransferQueues As New List(Of TransferQueue)
    Public Property TicketingActive As Boolean
    ''' <summary>Ticket categories separated by ";".</summary>
    Public Property TicketCategories As String = ""
    Public Property TranslationActive As Boolean
    Public Property CRMTabEnabled As Boolean
    Public Property CRMSettings As New clsCRMSettings
    Public Property Braintree As New clsBraintreeSettings
    Public Property Upscope As New clsUpscopeSettings
    Public Property TwilioEnabled As Boolean
    Public Property TwilioCallbackEnabled As Boolean
    Public Property TwilioCallbackSay As String = ""
    Public Property MitelMicollabPhone As Boolean
    Public Property ServerRestrictionPreventChatBlock As Boolean
    Public Property VideoChatActive As Boolean
    Public Property VideoChatSessionServer As String = ""
    Public Property VideoChatSessionError As String = ""
    Public Property RemoteControlActive As Boolean
    Public Property RemoteControlSessionServer As String = ""
    Public Property RemoteControlSessionSerial As String = ""
    Public Property RemoteControlSessionError As String = ""
    Public Property UploadedFiles As New List(Of String)

    Public Property Visitors As New dctVisitors
    Public Property ShowVisitorsGroupBy As Integer
    ''' <summary>0 all, 1 new, 2 returning, 3 prospects, 4 customers, 5 invited, 6 chatted, 7 spiders.</summary>
    Public Property ShowVisitListOfType As Integer
    Public Property ShowVisitListGroupBy As Integer
    ''' <summary>0 = any alert.</summary>
    Public Property ShowVisitListOfAlertNo As Integer
    ''' <summary>Comma-separated filter texts (any one matching keeps a visit).</summary>
    Public Property ShowVisitListContaining As String = ""
    Public Property VisitListsRunning As Boolean
    ''' <summary>Visit lists received so far, keyed by day (the date part only).</summary>
    Public Property VisitLists As New Dictionary(Of Date, clsVisitListForDate)
    Public Property Alerts As New List(Of clsAlertItem)

    Public Property PreviousChats As New dctPreviousChats
    Public Property PreviousChatsGridView As Boolean
    Public Property PreviousChatSelectedChatUID As String = ""
    Public Property ChatSearchResults As New List(Of clsPreviousChat)
    Public Property ChatSearchRunning As Boolean
    Public Property ChatSearchRunningPrevious As Boolean
    Public Property ChatSearchGridView As Boolean
    Public Property ChatSearchLastError As String = ""
    Public Property ChatSearchLastFromDate As Date
    Public Property ChatSearchLastToDate As Date
    Public Property ChatSearchLastSearchTerm As String = ""
    Public Property ChatSearchSelectedChatUID As String = ""

    Public Property TotalsToday As New clsDayTotals
    Public Property TotalsThisMonth As New clsDayTotals
    Public Property TotalsLastMonthToCurrentDay As New clsDayTotals
    ''' <summary>One entry per day received (today included), in date order.</summary>
    Public Property TotalsByDay As New List(Of clsDayTotals)

    ''' <summary>The site's local time now. Setting it (from the server) fixes the site's offset from this machine's clock.</summary>
    Public Property SiteCurrentTime As Date
        Get
            Return Now.Add(SiteTimeOffset)
        End Get
        Set(value As Date)
            SiteTimeOffset = value - Now
        End Set
    End Property

    ''' <summary>The domain with the characters a Windows file name cannot hold replaced by "_".</summary>
    Public ReadOnly Property DomainForFile As String
        Get
            Dim Chars As Char() = Domain.ToCharArray
            For i As Integer = 0 To Chars.Length - 1
                If "\/:*?""<>|".IndexOf(Chars(i)) >= 0 OrElse Char.IsControl(Chars(i)) Then Chars(i) = "_"c
            Next
            Return New String(Chars)
        End Get
    End Property

    ''' <summary>True when at least one invitation is enabled.</summary>
    Public ReadOnly Property DynamicInvitesAvailable As Boolean
        Get
            Return DynamicInvites.Any(Function(I) I.IsEnabled)
        End Get
    End Property

    ''' <summary>
    ''' The script block to paste into the site's pages, loading the gateway's tracking script for this domain.
    ''' On standard ports the address has no scheme, so the page's own scheme is used; otherwise Secure picks
    ''' https and the gateway's SSL address, else http and the gateway address and port. "" without a server.
    ''' </summary>
    ''' <param name="p2">Meaning not shown by the client (False at its only call); ignored.</param>
    Public Function TrackingCode(Secure As Boolean, p2 As Boolean) As String
        Dim Server As clsServer = Globals.ThisServer
        If Server Is Nothing Then Return ""
        Dim Base As String
        If Server.GatewayUsingStandardPorts Then
            Base = "//" & Server.ServerLicence.GatewayAddress
        ElseIf Secure Then
            Base = "https://" & Server.GatewayAddressSSL
        Else
            Dim Port As Integer = Server.ServerLicence.GatewayPort
            Base = "http://" & Server.ServerLicence.GatewayAddress & IIf(Port > 0 AndAlso Port <> 80, ":" & Port.ToString, "").ToString
        End If
        Return "<script type=""text/javascript"" src=""" & Base & "/track.js?domain=" & Uri.EscapeDataString(Domain) & """></script>"
    End Function

    ''' <summary>A visit's prospect types as one readable list: entries separated by ",", ";" or "|", trimmed, joined with ", ".</summary>
    Public Function ProspectTypeHeadings(ProspectTypes As String) As String
        If ProspectTypes Is Nothing Then Return ""
        Dim Parts = ProspectTypes.Split({","c, ";"c, "|"c}).Select(Function(P) P.Trim).Where(Function(P) P.Length > 0).Distinct()
        Return String.Join(", ", Parts)
    End Function

    ''' <summary>The name of the site alert with this number; "" when the site has none such.</summary>
    Public Function AlertDescription(AlertNo As Integer) As String
        Dim A As clsAlertItem = Alerts.FirstOrDefault(Function(X) X.AlertNo = AlertNo)
        If A Is Nothing Then Return ""
        Return A.Name
    End Function

    Public Function HasVisitListForDate(D As Date) As Boolean
        Return VisitLists.ContainsKey(D.Date)
    End Function

    ''' <summary>The visit list held for the day of D; Nothing when none has been received.</summary>
    Public Function VisitListForDate(D As Date) As clsVisitListForDate
        Return VisitLists.ValueOrNothing(D.Date)
    End Function

    ''' <summary>The totals held for the day of D; Nothing when none have been received.</summary>
    Public Function TotalsForDate(D As Date) As clsDayTotals
        Return TotalsByDay.FirstOrDefault(Function(T) T.ForDate.Date = D.Date)
    End Function

    ''' <summary>
    ''' Averages for one weekday (0 = Sunday … 6 = Saturday) over the complete days in TotalsByDay, i.e. before
    ''' the site's today: AverageChats, AverageNewVisitors, AverageTotalVisitors, AveragePageViews, AverageProspects.
    ''' All 0 when there is no such day; never Nothing.
    ''' </summary>
    Public Function TotalsWeekDays(DayNo As Integer) As clsDayTotals
        Dim Today As Date = SiteCurrentTime.Date
        Dim Days = TotalsByDay.Where(Function(T) CInt(T.ForDate.DayOfWeek) = DayNo AndAlso T.ForDate.Date < Today).ToList
        Dim Result As New clsDayTotals
        If Days.Count > 0 Then
            Result.AverageChats = CInt(Days.Average(Function(T) T.NoChatRequests))
            Result.AverageNewVisitors = CInt(Days.Average(Function(T) T.NoNewVisitorsToday))
            Result.AverageTotalVisitors = CInt(Days.Average(Function(T) T.NoVisitorsToday))
            Result.AveragePageViews = CInt(Days.Average(Function(T) T.NoPageViews))
            Result.AverageProspects = CInt(Days.Average(Function(T) T.NoProspects))
        End If
        Return Result
    End Function

    ''' <summary>True when totals are held for a day before the day of D (the "previous day" button).</summary>
    Public Function HasTotalsBeforeDate(D As Date) As Boolean
        Return TotalsByDay.Any(Function(T) T.ForDate.Date < D.Date)
    End Function

    ''' <summary>True when totals are held for a day after the day of D (the "next day" button).</summary>
    Public Function HasTotalsAfterDate(D As Date) As Boolean
        Return TotalsByDay.Any(Function(T) T.ForDate.Date > D.Date)
    End Function
End Class
