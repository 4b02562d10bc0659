' A site's traffic and chat figures for one day (or a month so far), with the weekday averages the site view compares against.
Public Class clsDayTotals
    Public Property ForDate As Date
    ''' <summary>True while the figures are known to be stale and should be asked for again.</summary>
    Public Property NeedsUpdating As Boolean
    Public Property NoVisitorsToday As Integer
    Public Property NoNewVisitorsToday As Integer
    Public Property NoPageViews As Integer
    Public Property NoProspects As Integer
    Public Property NoChatRequests As Integer
    Public Property NoChatsMissed As Integer
    Public Property AverageRating As Integer
    Public Property AverageSentiment As Integer
    Public Property AverageChats As Integer
    Public Property AverageNewVisitors As Integer
    Public Property AverageTotalVisitors As Integer
    Public Property AveragePageViews As Integer
    Public Property AverageProspects As Integer

    ''' <summary>Adds the counts of A and B onto this instance (the month so far plus today). Either may be Nothing.</summary>
    Public Sub Combine(A As clsDayTotals, B As clsDayTotals)
        For Each T As clsDayTotals In {A, B}
            If T Is Nothing Then Continue For
            NoVisitorsToday += T.NoVisitorsToday
            NoNewVisitorsToday += T.NoNewVisitorsToday
            NoPageViews += T.NoPageViews
            NoProspects += T.NoProspects
            NoChatRequests += T.NoChatRequests
            NoChatsMissed += T.NoChatsMissed
        Next
    End Sub
End Class
