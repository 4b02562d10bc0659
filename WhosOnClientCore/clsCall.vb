' A call of the server's telephony side; the client only imports its namespace, so it has no members yet.
Public Class clsCall
End Class
