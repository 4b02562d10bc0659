' An on-demand field a site lets the operator ask the visitor for (clsSite.ChatOnDemandFields).
Public Class clsChatSurveyField
    Public Property FieldName As String = ""
    Public Property FieldType As String = ""
    Public Property Prompt As String = ""
    Public Property Enabled As Boolean
End Class
