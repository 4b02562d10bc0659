' A form field a visitor submitted, in clsVisitDetail.FormVariables.
Public Class clsVisitDetailFormVar
    Public Property FormName As String = ""
    Public Property FieldName As String = ""
    Public Property FieldValue As String = ""
End Class
