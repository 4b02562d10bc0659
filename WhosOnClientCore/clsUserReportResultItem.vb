' One point of a date-grouped report series: a label and its value.
Public Class clsUserReportResultItem
    Public Property Label As String = ""
    Public Property LabelFullDate As String = ""
    Public Property TextLabel As String = ""
    Public Property Dated As Date
    Public Property Value As Long
    Public Property ValueDouble As Double
End Class
