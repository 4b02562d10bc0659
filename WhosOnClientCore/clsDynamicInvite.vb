' One of a site's invitations an operator can send to a visitor (clsSite.DynamicInvites).
Public Class clsDynamicInvite
    Public Property IsEnabled As Boolean
    Public Property Number As Integer
    Public Property InviteName As String = ""
End Class
