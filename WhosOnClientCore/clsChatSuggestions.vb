' Chat suggestions (phrases offered while typing) that the client keeps between sessions through Storage.
Public Class clsChatSuggestions
    Public Property Changed As Boolean
    Public Property Items As New List(Of String)

    ''' <summary>
    ''' Plain text, one suggestion per line ("\n"-separated); inside a suggestion "\" is written "\\" and a line break "\n".
    ''' Setting it replaces the suggestions with those stored.
    ''' </summary>
    Public Property Storage As String
        Get
            Return String.Join(vbLf, Items.Select(Function(S) S.Replace("\", "\\").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "\n")))
        End Get
        Set(value As String)
            Items.Clear()
            For Each Line In If(value, "").Replace(vbCr, "").Split(ChrW(10))
                If Line.Length > 0 Then Items.Add(Unescape(Line))
            Next
            Changed = False
        End Set
    End Property

    ''' <summary>Forgets every suggestion (the client has deleted the stored file).</summary>
    Public Sub Clear()
        Items.Clear()
        Changed = False
    End Sub

    Private Shared Function Unescape(Line As String) As String
        Dim Out As New Text.StringBuilder
        Dim i As Integer = 0
        While i < Line.Length
            If Line(i) = "\"c AndAlso i + 1 < Line.Length Then
                Out.Append(If(Line(i + 1) = "n"c, vbLf, Line(i + 1)))
                i += 2
            Else
                Out.Append(Line(i))
                i += 1
            End If
        End While
        Return Out.ToString
    End Function
End Class
