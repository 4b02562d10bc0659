' The core's shared state and helpers.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Public Module Globals

    ''' <summary>Where an OpenID login stands (clsServer.OpenIdStatus, clsOpenIdStatus.State).</summary>
    ''' <remarks>Nested here: at namespace level it clashes with the event clsServer.OpenIdState.</remarks>
    Public Enum OpenIdState
        Unknown
        None
        Cancelled
        Failed
        Redirect
        SelfHostedAuthorized
    End Enum

    ''' <summary>The connection; set by clsServer.New.</summary>
    Public ThisServer As clsServer

    ''' <summary>Encrypts saved passwords; the client's StringEncrypt is another clsEncryptor, so both read the same ones.</summary>
    Public ReadOnly StringEncryptor As New clsEncryptor

    ''' <summary>Display texts; the same object as the Shared clsServer.TextStrings.</summary>
    Public ReadOnly TextStrings As New clsTextStrings

    ''' <summary>The uploaded documents of the connection (ThisServer.UserUploadedFiles).</summary>
    Public ReadOnly Property UserUploadedFiles As colUserUploadedFiles
        Get
            If ThisServer Is Nothing Then Return Nothing
            Return ThisServer.UserUploadedFiles
        End Get
    End Property

    ' The channel of an ordinary website chat; other channels (SMS, social apps...) are shown by name.
    Private Const DefaultChannel As String = "web"

    Private Const EmailPattern As String = "[A-Za-z0-9._%+\-]+@[A-Za-z0-9\-]+(?:\.[A-Za-z0-9\-]+)*\.[A-Za-z]{2,}"
    Private Const URLPattern As String = "(?:(?:https?|ftp)://|www\.)[^\s<>""']+"
    Private ReadOnly EmailRegex As New Regex(EmailPattern)
    Private ReadOnly URLRegex As New Regex(URLPattern, RegexOptions.IgnoreCase)
    ' E-mail first, so that the host part of an address is not taken for a www. link.
    Private ReadOnly LinkOrEmailRegex As New Regex("(?<email>" & EmailPattern & ")|(?<url>" & URLPattern & ")", RegexOptions.IgnoreCase)

    ''' <summary>Marks link and e-mail entries of ExtractTextBlocksURLsAndEmails; the caller strips these 10 characters.</summary>
    Public Const LinkPrefix As String = "{{link//}}"

    ''' <summary>Reports an internal error of the core; the client gets it as clsServer.RunTimeError.</summary>
    Public Sub SystemError(ByVal ProcName As String, Optional ByRef ErrDesc As String = "")
        Trace.WriteLine(ProcName & ": " & ErrDesc)
        If ThisServer IsNot Nothing Then ThisServer.ReportRunTimeError(ProcName & ": " & ErrDesc)
    End Sub

    ' A URL that ends a sentence keeps the sentence's punctuation out of the link.
    Private Function TrimURL(ByVal URL As String) As String
        Return URL.TrimEnd("."c, ","c, ";"c, ":"c, "!"c, "?"c, ")"c, "]"c, "}"c)
    End Function

    ''' <summary>The first e-mail address in the text, "" when there is none.</summary>
    Public Function ExtractFirstEmailAddress(ByVal Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim M As Match = EmailRegex.Match(Text)
        Return If(M.Success, M.Value, "")
    End Function

    ''' <summary>The links in the text, in order: scheme links and, when IncludeWWW, bare www. forms.</summary>
    Public Function ExtractURLs(ByVal Text As String, ByVal IncludeWWW As Boolean) As List(Of String)
        Dim URLs As New List(Of String)
        If String.IsNullOrEmpty(Text) Then Return URLs
        For Each M As Match In LinkOrEmailRegex.Matches(Text)
            If Not M.Groups("url").Success Then Continue For
            Dim URL As String = TrimURL(M.Value)
            If Not IncludeWWW AndAlso URL.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then Continue For
            If URL.Length > 0 Then URLs.Add(URL)
        Next
        Return URLs
    End Function

    ''' <summary>
    ''' The text cut into display pieces, in order: plain text, links and e-mail addresses (these
    ''' prefixed with LinkPrefix), and each line break as its own vbCrLf entry.
    ''' </summary>
    Public Function ExtractTextBlocksURLsAndEmails(ByVal Text As String) As List(Of String)
        Dim Blocks As New List(Of String)
        If Text Is Nothing Then Return Blocks
        Dim Lines() As String = Regex.Split(Text, "\r\n|\n|\r")
        For LineNo As Integer = 0 To Lines.Length - 1
            If LineNo > 0 Then Blocks.Add(vbCrLf)
            Dim Line As String = Lines(LineNo)
            Dim Pos As Integer = 0
            For Each M As Match In LinkOrEmailRegex.Matches(Line)
                Dim Link As String = If(M.Groups("url").Success, TrimURL(M.Value), M.Value)
                If M.Index > Pos Then Blocks.Add(Line.Substring(Pos, M.Index - Pos))
                Blocks.Add(LinkPrefix & Link)
                Pos = M.Index + Link.Length
            Next
            If Pos < Line.Length Then Blocks.Add(Line.Substring(Pos))
        Next
        Return Blocks
    End Function

    ''' <summary>A waited/chatted time for display, e.g. "45 Secs", "2 Mins", "2 Mins 5 Secs" (minutes keep counting past the hour).</summary>
    Public Function DurationFromSeconds(ByVal Seconds As Integer) As String
        If Seconds < 0 Then Seconds = 0
        Dim Mins As Integer = Seconds \ 60
        Dim Secs As Integer = Seconds Mod 60
        If Mins = 0 Then Return Secs.ToString & " " & TextStrings.Secs
        If Secs = 0 Then Return Mins.ToString & " " & TextStrings.Mins
        Return Mins.ToString & " " & TextStrings.Mins & " " & Secs.ToString & " " & TextStrings.Secs
    End Function

    ''' <summary>The display text of a clsServer.opStatus value, from the TextStrings.</summary>
    Friend Function StatusTextFor(ByVal Status As Integer) As String
        Select Case Status
            Case clsServer.opStatus.Online : Return TextStrings.StatusOnline
            Case clsServer.opStatus.Busy : Return TextStrings.StatusBusy
            Case clsServer.opStatus.BRB : Return TextStrings.StatusBRB
            Case clsServer.opStatus.Away, clsServer.opStatus.AwayDND : Return TextStrings.StatusAway
            Case Else : Return TextStrings.StatusOffline
        End Select
    End Function

    ''' <summary>Case-insensitive search match; an empty search text matches everything.</summary>
    Friend Function TextContains(ByVal Text As String, ByVal SearchText As String) As Boolean
        If String.IsNullOrEmpty(SearchText) Then Return True
        If Text Is Nothing Then Return False
        Return Text.IndexOf(SearchText, StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function

    ''' <summary>A department and the names of comma-separated skill IDs (from ThisServer.UserSkills), joined by ", "; unknown IDs are left out.</summary>
    Friend Function DepartmentAndSkillNames(ByVal Department As String, ByVal SkillIDs As String) As String
        Dim Parts As New List(Of String)
        If Not String.IsNullOrEmpty(Department) Then Parts.Add(Department)
        If Not String.IsNullOrEmpty(SkillIDs) AndAlso ThisServer IsNot Nothing Then
            For Each ID As String In SkillIDs.Split(","c)
                Dim Skill As clsSkill = ThisServer.UserSkills.SkillFromID(ID.Trim)
                If Skill IsNot Nothing AndAlso Skill.Name.Length > 0 Then Parts.Add(Skill.Name)
            Next
        End If
        Return String.Join(", ", Parts)
    End Function

    ''' <summary>The value under Key; Nothing when Key is Nothing or absent (the keyed lists' lookups).</summary>
    <Extension()>
    Friend Function ValueOrNothing(Of TKey, TValue)(ByVal D As Dictionary(Of TKey, TValue), ByVal Key As TKey) As TValue
        Dim V As TValue = Nothing
        If Key IsNot Nothing Then D.TryGetValue(Key, V)
        Return V
    End Function

    ''' <summary>The name of a language code in that language's own tongue, or the code itself when it is no known culture.</summary>
    Friend Function NativeLanguageName(ByVal Code As String) As String
        If Code.Length = 0 Then Return ""
        Try
            Return CultureInfo.GetCultureInfo(Code).NativeName
        Catch ex As CultureNotFoundException
            Return Code
        End Try
    End Function

    ''' <summary>True when a chat came through no particular channel or the ordinary website channel.</summary>
    <Extension()>
    Public Function ChannelIsEmptyOrDefault(ByVal Channel As String) As Boolean
        If Channel Is Nothing Then Return True
        Dim C As String = Channel.Trim
        Return C.Length = 0 OrElse String.Equals(C, DefaultChannel, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
