' A page of a visit, in clsVisitDetail.PagesViewed.
Public Class clsVisitDetailPage
    Public Property PageTime As Date
    Public Property PageName As String = ""
    Public Property PageURL As String = ""
    ''' <summary>HTTP status of the page view; below 400 is a good page.</summary>
    Public Property PageStatus As Integer
End Class
