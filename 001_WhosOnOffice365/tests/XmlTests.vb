' Tests of clsXML: values written by Append and read back by Extract, and the output switches.
Imports WhosOnOffice365
Imports Xunit

Public Class XmlTests
    <Fact>
    Public Sub EachValueType_ReadsBackAsWritten()
        Dim Text As String = "a &lt; b & 'c' ""d"" <e>" & vbCrLf & vbTab & "f"
        Dim Wide As String = "A€ ü"
        Dim Stamp As Date = #3/5/2024 10:11:12 AM#
        Dim Midnight As Date = #3/5/2024#
        Dim Writer As New clsXML
        Writer.Append(Text, "S") : Writer.Append(Wide, "U") : Writer.Append(42, "I") : Writer.Append(12345678901L, "L")
        Writer.Append(1.5, "D") : Writer.Append(True, "B") : Writer.Append(Stamp, "T") : Writer.Append(Midnight, "M")
        Dim Written As String = Writer.GetXML()
        ' The ampersand of an already escaped "&lt;" is escaped again, and CR, LF and TAB are
        ' written as character references, so the text reads back literally.
        Assert.Contains("<S>a &amp;lt; b &amp; &apos;c&apos; &quot;d&quot; &lt;e&gt;#xD;#xA;#x9;f</S>", Written)
        Assert.Contains("<U>" & Chr(2) & "004120AC002000FC</U>", Written)
        ' True is written as CInt(True), which is -1 in Visual Basic.
        Assert.Contains("<B>-1</B>", Written)
        Assert.Contains("<T>2024-03-05 10:11:12</T>", Written)

        Dim Reader As New clsXML With {.XML = Written}
        Dim S As String = "", U As String = "", I As Integer, L As Long, D As Double, B As Boolean, T As Date, M As Date
        ' Tag names match regardless of case: "s" finds the element written as <S>.
        Assert.True(Reader.Extract(S, "s"))
        Reader.Extract(U, "U") : Reader.Extract(I, "I") : Reader.Extract(L, "L")
        Reader.Extract(D, "D") : Reader.Extract(B, "B") : Reader.Extract(T, "T") : Reader.Extract(M, "M")
        Assert.Equal(Text, S)
        Assert.Equal(Wide, U)
        Assert.Equal({42L, 12345678901L}, {CLng(I), L})
        Assert.Equal(1.5, D)
        Assert.True(B)
        Assert.Equal({Stamp, Midnight}, {T, M})
        ' The cursor only moves forward, so an element already passed is not found again.
        Assert.False(Reader.Extract(S, "S"))
        Assert.Equal("", S)
    End Sub

    <Fact>
    Public Sub ExtractUntil_StopsTheSearchAtThatTag()
        ' "stop" ends the search at <Stop>, again regardless of case, so <B> beyond it is not
        ' found and B is reset to 0.
        Dim Reader As New clsXML With {.XML = "<A>1</A><Stop></Stop><B>2</B>", .ExtractUntil = "stop"}
        Dim A As Integer, B As Integer = 9
        Assert.False(Reader.Extract(B, "B"))
        Assert.Equal(0, B)
        ' The failed search for B did not move the cursor, so A, which lies before Stop, is still
        ' found.
        Assert.True(Reader.Extract(A, "A"))
        Reader.ExtractUntil = ""
        Assert.True(Reader.Extract(B, "B"))
        Assert.Equal({1, 2}, {A, B})
    End Sub

    <Fact>
    Public Sub EmptyValues_AreSkippedUnlessBlankTagsAreAsked()
        Dim Write = Function(X As clsXML) As String
                        X.XMLSectionStart("R")
                        X.Append("", "E") : X.Append(0, "Z") : X.Append(False, "F") : X.Append("v", "V")
                        X.XMLSectionEnd("R")
                        Return X.GetXML()
                    End Function
        ' By default each element is indented with a tab on its own line. The empty string, zero
        ' and False are left out.
        Assert.Equal("<R>" & vbLf & vbTab & "<V>v</V>" & vbLf & "</R>" & vbLf, Write(New clsXML))
        ' EmitSmall drops the line breaks and tabs.
        Assert.Equal("<R><V>v</V></R>", Write(New clsXML With {.EmitSmall = True}))
        Dim Blank As String = Write(New clsXML With {.EmitSmall = True, .EmitBlankTags = True})
        Assert.Equal("<R><E></E><Z></Z><F></F><V>v</V></R>", Blank)

        Dim Reader As New clsXML With {.XML = Blank}
        Dim E As String = "x", Z As Integer = 5, F As Boolean = True
        ' And, not AndAlso, so all three reads run in order even if one fails. An empty element
        ' reads back as "", 0 or False and counts as found.
        Assert.True(Reader.Extract(E, "E") And Reader.Extract(Z, "Z") And Reader.Extract(F, "F"))
        Assert.Equal("", E)
        Assert.Equal(0, Z)
        Assert.False(F)
    End Sub

    <Fact>
    Public Sub Password_IsWrittenEncryptedAndReadBack()
        Dim Writer As New clsXML
        Writer.AppendPassword("s3cret<&>", "P")
        Dim Written As String = Writer.GetXML()
        ' The password is written with an "enc:" prefix rather than as plain text.
        Assert.StartsWith("<P>enc:", Written)
        Assert.DoesNotContain("s3cret", Written)

        Dim Reader As New clsXML With {.XML = Written}
        Dim P As String = ""
        ' The fourth argument, True, makes Extract undo AppendPassword's encryption.
        Reader.Extract(P, "P", False, True)
        Assert.Equal("s3cret<&>", P)
    End Sub
End Class
