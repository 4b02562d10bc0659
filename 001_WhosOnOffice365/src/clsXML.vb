' Reads and writes a flat, tag-based text format by string searching rather than with an XML
' parser. Writing appends escaped, optionally hex-encoded values to the XMLRM buffer, indented by
' the current section level, and GetXML returns the result. Reading loads text through the XML
' property, and each Extract call searches a lowercased copy forward from a shared pointer, so
' elements must be pulled in the order they were written. The type of the variable passed to
' Extract decides how the text is converted back, reversing the encoding that Append applied.
Option Explicit On

Imports System.Text

Public Class clsXML
    ''' <summary>
    ''' 1-based index into XMLLower where the next Extract search starts; it only moves forward
    ''' until the XML property is set again.
    ''' </summary>
    Private XMLPointer As Integer = 1
    Private XMLLower As String = ""
    Private XMLLoweredLength As Integer = 0
    ''' <summary>
    ''' XMLLower is built lazily on the first Extract after XML is set, and this flag marks it as
    ''' current.
    ''' </summary>
    Private XMLLowered As Boolean = False

    ''' <summary>
    ''' Output buffer for every Append and section call; it is separate from XMLString, which only
    ''' Extract reads.
    ''' </summary>
    Private XMLRM As New StringBuilder
    Private XMLRMInited As Boolean = False

    ''' <summary>
    ''' Current section depth, raised by XMLSectionStart and lowered by XMLSectionEnd; it sets the
    ''' number of indent tabs.
    ''' </summary>
    Private XMLLevel As Integer = 0

    Private XMLString As String = ""

    Private XMLExtractUntil As String = ""
    ''' <summary>
    ''' Position of the ExtractUntil tag in XMLLower, or 0 when it has not been located yet or no
    ''' limit applies.
    ''' </summary>
    Private XMLExtractUntilPOS As Integer = 0

    Private XMLTerminator As String = Chr(10)

    ''' <summary>
    ''' Any value other than a single line feed also turns off indentation, because XMLIndent only
    ''' indents with Chr(10).
    ''' </summary>
    Public Property LineTerminator As String
        Get
            Return XMLTerminator
        End Get
        Set(ByVal Value As String)
            XMLTerminator = Value
        End Set
    End Property

    ''' <summary>
    ''' Compact output: no line terminator, and so no indentation either. False restores the line
    ''' feed.
    ''' </summary>
    Public Property EmitSmall As Boolean
        Get
            Return XMLTerminator.Length = 0
        End Get
        Set(ByVal Value As Boolean)
            XMLTerminator = If(Value, "", Chr(10))
        End Set
    End Property

    ''' <summary>
    ''' When True, Append writes the empty strings, zeros and False that it otherwise skips as
    ''' blank tags, which Extract reads back as the same empty values.
    ''' </summary>
    Public Property EmitBlankTags As Boolean

    Public Property XML As String
        Get
            Return XMLString
        End Get
        Set(ByVal Value As String)
            ' Tabs and line feeds are stripped so indented output from Append reads back as one
            ' line; carriage returns are kept.
            If Value.Length Then
                XMLString = Value

                'trim line feeds and tabs
                XMLString = Replace(XMLString, Chr(9), "")
                XMLString = Replace(XMLString, Chr(10), "")
                XMLString = Trim(XMLString)
            Else
                XMLString = ""
            End If

            ' Forces Extract to rebuild the lowered copy and to start searching again from the
            ' first character.
            XMLLowered = False
            XMLLower = Nothing

            XMLLevel = 0
            XMLPointer = 1
        End Set
    End Property

    Public Function GetXML() As String

        On Error Resume Next

        Return XMLRM.ToString

    End Function

    ''' <summary>
    ''' Limits Extract to elements that start before the first occurrence of this tag, stored
    ''' lowercased as an opening tag, e.g. "Contact" becomes "&lt;contact&gt;".
    ''' </summary>
    Public Property ExtractUntil As String
        Get
            Return XMLExtractUntil
        End Get
        Set(ByVal Value As String)
            If Value.Length > 0 Then
                XMLExtractUntil = "<" & LCase(Value) & ">"
            Else
                XMLExtractUntil = ""
            End If
            ' Reset so the next Extract looks the tag up again in the current text.
            XMLExtractUntilPOS = 0
        End Set
    End Property

    ''' <summary>
    ''' Finds the next &lt;Element&gt; after the pointer, case-insensitively, and converts its text
    ''' by the type of Var; on any miss Var gets its type's empty value from NullVar and False is
    ''' returned. IsXML returns the raw inner text, and IsPassword decrypts an "enc:"-prefixed
    ''' value.
    ''' </summary>
    Public Function Extract(ByRef Var As Object, Element As String, Optional IsXML As Boolean = False, Optional IsPassword As Boolean = False) As Boolean

        Dim Temp As String

        Dim Found As Boolean

        Dim SP As Integer
        Dim EP As Integer

        On Error GoTo L0

        'lower XML if not done yet
        If Not XMLLowered Then
            XMLLower = XMLString.ToLower
            XMLLoweredLength = XMLLower.Length
            XMLLowered = True
        End If

        'set the extract until position if not done yet
        If XMLExtractUntil.Length > 0 And XMLExtractUntilPOS = 0 Then
            ' If the limit tag is not in the text, the limit is dropped for this text.
            XMLExtractUntilPOS = InStr(1, XMLLower, XMLExtractUntil)
            If XMLExtractUntilPOS = 0 Then XMLExtractUntil = ""
        End If

        'test for past the end of the XML
        If XMLPointer >= XMLLoweredLength Then
            Var = NullVar(Var)
            Return False
        End If

        'get search data started
        Element = LCase(Element)

        'search for the start element starting from the current position
        SP = InStr(XMLPointer, XMLLower, "<" & Element & ">")

        'test for past the extractuntil position
        If XMLExtractUntilPOS > 0 And SP > XMLExtractUntilPOS Then SP = 0

        If SP > 0 Then
            'start element found - find the end element
            EP = InStr(SP + 1, XMLLower, "</" & Element & ">")

            If EP > 0 Then
                'end element found - get the data
                Temp = Mid(XMLString, SP + Len(Element) + 2, EP - (SP + Len(Element) + 2))

                'move the pointer
                XMLPointer = EP + Len(Element) + 3

                Found = True
            Else 'no end element - set var empty
                Var = NullVar(Var)
                Return False
            End If
        Else 'no start element - set var empty
            Var = NullVar(Var)
            Return False
        End If

        If IsPassword Then
            If Mid(Temp, 1, 4) = "enc:" Then
                'encrypted password - decrypt
                Var = DecryptString(Mid(Temp, 5))
            Else
                Var = XPVar(Var, Temp)
            End If
        Else
            If Not IsXML Then
                Var = XPVar(Var, Temp)
            Else
                Var = Temp
            End If
        End If

        Return Found

L0:

        SystemError("XML.Extract")

        Return Found

    End Function

    ''' <summary>
    ''' Converts element text to the type Var already holds, undoing Append's encoding, so callers
    ''' must pass a variable initialised to the wanted type, such as "" or 0.
    ''' </summary>
    Private Function XPVar(ByRef Var As Object, Data As String) As Object

        On Error GoTo L0

        Dim Compound As Object

        Select Case VarType(Var)
            Case vbString
                ' Reverses Append in the opposite order: the hex form first, then entities, then
                ' the # codes, each group only when its marker character is present.
                Compound = UDecode(Data)
                If InStr(1, Compound, "&") > 0 Then
                    Compound = Replace(Compound, "&apos;", "'")
                    Compound = Replace(Compound, "&quot;", Chr(34))
                    Compound = Replace(Compound, "&lt;", "<")
                    Compound = Replace(Compound, "&gt;", ">")
                    ' "&amp;" goes last so an escaped entity such as "&amp;lt;" is not decoded twice.
                    Compound = Replace(Compound, "&amp;", "&")
                End If
                If InStr(1, Compound, "#") > 0 Then
                    Compound = Replace(Compound, "#xD;", vbCr)
                    Compound = Replace(Compound, "#xA;", vbLf)
                    Compound = Replace(Compound, "#x9;", vbTab)
                    Compound = Replace(Compound, "#1A;", Chr(26))
                End If
                Return Compound

            ' A conversion failure, such as CInt on non-numeric text, jumps to L0 and returns
            ' Compound, which is unassigned for these numeric cases.
            Case vbInteger : Return CInt(Data)
            Case vbLong : Return CLng(Data)
            Case vbSingle : Return CSng(Data)
            Case vbDouble : Return CDbl(Data)

            ' Text with a space is read as a date plus a time of day, matching the "yyyy-MM-dd
            ' HH:mm:ss" form Append writes.
            Case vbDate : If InStr(1, Data, " ") > 0 Then Return DateValue(Data).Add(TimeValue(Data).TimeOfDay) Else Return DateValue(Data)
            ' Append writes True as -1, which CBool reads back as True.
            Case vbBoolean : Return CBool(Data)
            Case Else
                ' Other types skip the hex decoding and the #1A; code, so only the entities and
                ' the three whitespace codes are undone.
                Compound = Data

                Compound = Replace(Compound, "&apos;", "'")
                Compound = Replace(Compound, "&quot;", Chr(34))
                Compound = Replace(Compound, "&lt;", "<")
                Compound = Replace(Compound, "&gt;", ">")
                Compound = Replace(Compound, "&amp;", "&")
                Compound = Replace(Compound, "#xD;", vbCr)
                Compound = Replace(Compound, "#xA;", vbLf)
                Return Replace(Compound, "#x9;", vbTab)
        End Select

        Return Compound

L0:
        Return Compound

    End Function

    ''' <summary>
    ''' Gives the empty value for Var's type; objects, errors and any other type all get an empty
    ''' string.
    ''' </summary>
    Private Function NullVar(ByRef Var As Object) As Object

        Select Case VarType(Var)
            Case vbString : Return ""
            Case vbInteger, vbDouble, vbSingle, vbCurrency, vbLong : Return 0
            Case vbDate : Return Date.MinValue
            Case vbBoolean : Return False
            Case vbObject
            Case VariantType.Error
        End Select

        Return ""

    End Function

    ''' <summary>
    ''' Empty strings, zero integers and False are not written unless EmitBlankTags is set. A
    ''' later Extract then gets the same empty values from NullVar.
    ''' </summary>
    Public Sub Append(Data As Object, Name As String)

        On Error GoTo L0

        Select Case VarType(Data)

            Case vbString
                ' Escaping runs & first so the & in entities added afterwards is not escaped
                ' again; UEncode runs last, on the fully escaped text.
                If CStr(Data).Length Then

                    Data = Replace(Data, "&", "&amp;")
                    Data = Replace(Data, Chr(39), "&apos;")
                    Data = Replace(Data, Chr(34), "&quot;")
                    Data = Replace(Data, "<", "&lt;")
                    Data = Replace(Data, ">", "&gt;")

                    Data = Replace(Data, Chr(9), "#x9;")
                    Data = Replace(Data, Chr(13), "#xD;")
                    Data = Replace(Data, Chr(10), "#xA;")
                    Data = Replace(Data, Chr(26), "#1A;")

                    Data = UEncode(Data)
                ElseIf Not EmitBlankTags Then
                    Exit Sub
                End If
            Case vbDate
                ' Written in a fixed form that XPVar splits at the space back into a date and a
                ' time.
                Data = Format(Data, "yyyy-MM-dd HH:mm:ss")
            Case vbInteger, vbLong, vbCurrency
                ' Zero counts as blank, like an empty string, since NullVar also returns 0 when
                ' the tag is missing.
                If Data = 0 Then
                    If Not EmitBlankTags Then Exit Sub
                    Data = ""
                End If
            Case vbBoolean
                If Data = True Then
                    ' True is stored as -1.
                    Data = -1
                ElseIf EmitBlankTags Then
                    Data = ""
                Else
                    Exit Sub
                End If
            ' Single, Double, objects and errors are written through CStr unchanged, zero
            ' included.
            Case vbSingle, vbDouble, vbObject, VariantType.Error

        End Select

        ' Name is inserted as given, without escaping.
        XMLRM.Append(XMLIndent() & "<" & Name & ">" & CStr(Data) & "</" & Name & ">" & XMLTerminator)

        Exit Sub
L0:
        SystemError("XML.Append")
    End Sub

    Public Sub AppendPassword(Data As String, Name As String)

        On Error GoTo L0

        ' Empty passwords write nothing; the "enc:" prefix lets Extract tell encrypted values from
        ' plain ones.
        If Len(Data) Then XMLRM.Append(XMLIndent() & "<" & Name & ">enc:" & EncryptString(Data) & "</" & Name & ">" & XMLTerminator)

        Exit Sub
L0:
        SystemError("XML.AppendPassword")
    End Sub

    ''' <summary>
    ''' Copies an XML fragment line by line, trimming each line and dropping empty ones, then
    ''' re-indents it at the current level, optionally wrapped in a SectionName section.
    ''' </summary>
    Public Sub AppendXML(ByRef XML As String, Optional SectionName As String = "")

        Dim Lines() As String
        Dim Line As Long
        Dim Entry As String

        On Error GoTo L0

        If Len(XML) Then
            If Len(SectionName) Then XMLSectionStart(SectionName)
            Lines = Split(XML, Chr(10))
            For Line = 0 To UBound(Lines)
                Entry = Trim(Lines(Line))
                If Len(Entry) Then XMLRM.Append(XMLIndent() & Entry & XMLTerminator)
            Next
            If Len(SectionName) Then XMLSectionEnd(SectionName)
        End If

        Exit Sub
L0:
        SystemError("XML.AppendXML")

    End Sub

    Public Sub XMLAddHeader()
        XMLRM.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" & XMLTerminator)
    End Sub

    Private Sub XMLInit()

        On Error GoTo L0

        If Not XMLRMInited Then
            XMLRM = New StringBuilder
            XMLRMInited = True
        End If

        Exit Sub
L0:
        SystemError("XMLInit")
    End Sub

    Private Function XMLIndent() As String
        ' Tabs only appear with the default line feed terminator; at level 2 each line gets two
        ' tabs.
        If XMLLevel > 0 And XMLTerminator = Chr(10) Then Return New String(Chr(9), XMLLevel) Else Return ""
    End Function

    Public Sub XMLSectionStart(Name As String)

        On Error GoTo L0

        XMLRM.Append(XMLIndent() & "<" & Name & ">" & XMLTerminator)
        ' The level rises after the opening tag, so the section's children sit one tab deeper than
        ' it.
        XMLLevel += 1

        Exit Sub
L0:
        SystemError("XMLSectionStart")
    End Sub

    Public Sub XMLSectionEnd(Name As String)

        On Error GoTo L0

        ' Lowering first puts the closing tag at the same depth as its opening tag; the level
        ' never goes below 0.
        If XMLLevel > 0 Then XMLLevel -= 1
        XMLRM.Append(XMLIndent() & "</" & Name & ">" & XMLTerminator)

        Exit Sub
L0:
        SystemError("XMLSectionEnd")
    End Sub

    ''' <summary>
    ''' If any character is above 255, the whole string becomes Chr(2) followed by four hex digits
    ''' per character, e.g. "A€" gives Chr(2) &amp; "004120AC"; otherwise the text is returned
    ''' unchanged.
    ''' </summary>
    Private Function UEncode(Text As String) As String

        On Error Resume Next

        Dim Out As StringBuilder

        Dim TX As Integer
        Dim Cd As Integer

        Dim Ec As String

        Dim XC As Boolean

        For TX = 1 To Len(Text)
            Cd = AscW(Mid(Text, TX, 1))
            If Cd > 255 Or Cd < 0 Then
                XC = True
                Exit For
            End If
        Next

        If XC Then
            Out = New StringBuilder
            For TX = 1 To Len(Text)
                Cd = AscW(Mid(Text, TX, 1))
                ' Padding with zeros and keeping the right four digits gives a fixed width, so 65
                ' becomes "0041".
                Ec = "0000" & Hex(Cd)
                Ec = Right(Ec, 4)
                Out.Append(Ec)
            Next TX

            UEncode = Chr(2) & Out.ToString

        Else
            UEncode = Text
        End If

    End Function

    ''' <summary>
    ''' Undoes UEncode: a leading Chr(2) marks the hex form, read in four-digit groups from the
    ''' second character, and a group that parses to 0 is skipped.
    ''' </summary>
    Private Function UDecode(Text As String) As String

        On Error Resume Next

        Dim Out As StringBuilder

        Dim TX As Integer
        Dim Ec As String
        Dim Cd As Integer

        If Len(Text) Then
            If Asc(Mid(Text, 1, 1)) = 2 Then
                Out = New StringBuilder
                For TX = 2 To Len(Text) Step 4
                    Ec = Mid(Text, TX, 4)
                    Cd = Val("&h" & Ec)
                    If Cd Then Out.Append(ChrW(Cd))
                Next

                UDecode = Out.ToString
            Else
                UDecode = Text
            End If
        Else
            UDecode = Text
        End If

    End Function

    ''' <summary>
    ''' Passwords use the core's encryptor, so the text is the same one the client saves elsewhere.
    ''' </summary>
    Private Function DecryptString(value As String) As String
        Return New clsEncryptor().DecryptString(value)
    End Function

    Private Function EncryptString(value As String) As String
        Return New clsEncryptor().EncryptString(value)
    End Function
End Class
