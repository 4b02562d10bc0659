' A ticket raised from a chat: what the ticket window fills before the server call that sends it.
Public Class clsPreviousChatTicket
    Public Property Topic As String = ""
    Public Property Subject As String = ""
    Public Property Category As String = ""
    Public Property CategoryNumber As Integer
    Public Property Dept As String = ""
    Public Property Important As Boolean
    Public Property VisitorIP As String = ""
    Public Property VisitorUsername As String = ""
    Public Property VisitorVisitNumber As Integer
End Class
