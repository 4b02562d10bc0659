' A user account of the server, online or not (clsServer.Users).
Public Class clsUser
    Public Property UserName As String = ""
    Public Property FullName As String = ""
    ''' <summary>The user's photo as Base64 image data, "" when none.</summary>
    Public Property PhotoBase64 As String = ""
End Class
