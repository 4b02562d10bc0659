' A site alert (a named condition a visit can trigger), as listed in clsSite.Alerts.
Public Class clsAlertItem
    Public Property AlertNo As Integer
    Public Property Name As String = ""
End Class
