' A group of users; the client only holds a selected one, so it has no members yet.
Public Class clsUserGroup
End Class
