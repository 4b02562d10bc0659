' The visitor-list enums that colVisitorsListView.UpdateVisitor (VisitorList.vb) assigns and compares.

''' <summary>What a visitor row is doing, stored in clsVisitorListView.Status.</summary>
Public Enum VisitorStatus
    NotMoving
    Chatting
    Prospects
    Returned
    [New]
End Enum

Partial Public Class colVisitorsListView

    ''' <summary>
    ''' The grouping a site's ShowVisitorsGroupBy asks for. It sits inside colVisitorsListView
    ''' because there a bare GroupBy would bind to the LINQ GroupBy extension of the collection.
    ''' It starts at 1: 0 is "-Nothing-" in the Group By combo and falls to no grouping.
    ''' </summary>
    Public Enum GroupBy
        Status = 1
        Page
        Location
        Browser
        Alert
    End Enum

End Class
