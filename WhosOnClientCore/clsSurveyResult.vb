' One answered survey field of a chat.
Public Class clsSurveyResult
    Public Property FieldName As String = ""
    Public Property FieldValue As String = ""
    ''' <summary>The server's name for a built-in field, e.g. "chat rating"; "" for site fields.</summary>
    Public Property BuiltinField As String = ""
    Public Property IsEmail As Boolean
    Public Property IsURL As Boolean
    Public Property IsInternal As Boolean
End Class
