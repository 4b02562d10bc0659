' A site's visit list for one day, as cached on the site (clsSite.VisitListForDate).
Public Class clsVisitListForDate
    Public Property Visits As New List(Of clsVisitList)
    ''' <summary>When the list was last filled from the server (local time).</summary>
    Public Property LastUpdated As Date

    ''' <summary>How many of the visits triggered the given alert.</summary>
    Public Function CountForAlertType(AlertNo As Integer) As Integer
        Return Visits.Where(Function(V) V.AlertNo = AlertNo).Count()
    End Function
End Class
