' Argument of clsServer.VisitorRemoved: which visitor (by its GridKey) left which site.
Public Class clsVisitorRemovedInfo
    Public Property Site As clsSite
    Public Property VisitorKey As String = ""
End Class
