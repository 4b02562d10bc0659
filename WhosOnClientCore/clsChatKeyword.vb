' A keyword found in a chat, and whether a canned response carries it.
Public Class clsChatKeyword
    Public Property Word As String = ""
    Public Property HasCannedResponse As Boolean
End Class
