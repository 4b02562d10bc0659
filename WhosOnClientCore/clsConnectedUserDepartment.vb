' A department operators belong to, with whether anyone in it is online (clsServer.ConnectedUserDepartments).
Public Class clsConnectedUserDepartment
    Public Property DepartmentName As String = ""
    Public Property SomeOnline As Boolean
End Class
