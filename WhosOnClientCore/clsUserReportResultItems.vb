' A report result grouped by date for charts, with its total and extreme items.
Public Class clsUserReportResultItems
    Public Property List As New List(Of clsUserReportResultItem)
    Public Property ValueIsDouble As Boolean
    Public Property TotalInteger As Long
    Public Property TotalDouble As Double
    Public Property MinimumItemInteger As clsUserReportResultItem
    Public Property MaximumItemInteger As clsUserReportResultItem
    Public Property MinimumItemDouble As clsUserReportResultItem
    Public Property MaximumItemDouble As clsUserReportResultItem
End Class
