' A chat's survey answers (pre-chat, post-chat, listen view).
Public Class clsChatSurvey
    Public Property Fields As List(Of clsSurveyResult)
    ''' <summary>Set by core when fields change; the client clears it after redrawing.</summary>
    Public Property Changed As Boolean

    Public Sub New()
        Fields = New List(Of clsSurveyResult)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Fields.Count
        End Get
    End Property
End Class
