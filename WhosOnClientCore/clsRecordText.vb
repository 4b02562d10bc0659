' Reads and writes the small record texts (sent counts, news feed, report results) through the project's clsXML.
Friend Class clsRecordText
    ''' <summary>Dates are written in this one invariant form, so the reader never depends on the culture.</summary>
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>The inner text of every &lt;Name&gt; element, in order: raw (to read its fields) or, with Unescaped, as the value Append wrote.</summary>
    Public Shared Function Records(Text As String, Name As String, Optional Unescaped As Boolean = False) As List(Of String)
        Dim Result As New List(Of String)
        Dim X As New clsXML
        X.XML = If(Text, "")
        Dim R As Object = ""
        While X.Extract(R, Name, Not Unescaped)
            Result.Add(CStr(R))
            R = ""
        End While
        Return Result
    End Function

    ''' <summary>The unescaped text of the first &lt;Name&gt; element, "" if absent (clsXML skips empty values when writing).</summary>
    Public Shared Function Field(Text As String, Name As String) As String
        Dim X As New clsXML
        X.XML = If(Text, "")
        Dim V As Object = ""
        X.Extract(V, Name)
        Return CStr(V)
    End Function

    Public Shared Function NewWriter() As clsXML
        Return New clsXML With {.LineTerminator = ""}
    End Function

    Public Shared Function DateText(D As Date) As String
        Return D.ToString(DateFormat, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Reads DateFormat, falling back to any form the current culture understands; MinValue if none.</summary>
    Public Shared Function ParseDate(Text As String) As Date
        Dim D As Date
        If Date.TryParseExact(Text, DateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, D) Then Return D
        If Date.TryParse(Text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, D) Then Return D
        If Date.TryParse(Text, D) Then Return D
        Return Date.MinValue
    End Function
End Class
