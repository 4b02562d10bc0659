' A site as listed in the server status (clsServerStatus.Sites).
Public Class clsServerStatusSite
    Public Property Domain As String = ""
End Class
