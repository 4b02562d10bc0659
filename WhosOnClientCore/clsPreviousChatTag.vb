' A chat tag used on the viewed day, with how many chats carry it and whether the tag filter selects it.
Public Class clsPreviousChatTag
    ''' <summary>The tag text; "" stands for "chats without a tag".</summary>
    Public Property Tag As String = ""
    Public Property Count As Integer
    Public Property IsSelected As Boolean

    Public ReadOnly Property Header As String
        Get
            Return Tag & " (" & Count.ToString & ")"
        End Get
    End Property
End Class
