' One name (operator, department, visitor, rating or sentiment) with the number of a day's chats that have it.
Public Class clsPreviousChatNameAndCount
    Public Property Text As String = ""
    Public Property Count As Integer
    ''' <summary>Chats out of the day's total, for the tooltip.</summary>
    Public Property TotalCount As Integer

    Public ReadOnly Property JustStats As String
        Get
            Return Count.ToString & " (" & If(TotalCount > 0, CInt(Count * 100 / TotalCount), 0).ToString & "%)"
        End Get
    End Property

    Public ReadOnly Property TextWithStats As String
        Get
            Return Text & " - " & JustStats
        End Get
    End Property
End Class
