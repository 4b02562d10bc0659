' One line of a chat: a message, a note, or a server/transfer/finish line (clsChat.ChatLines).
Public Class clsChatLine
    Public Property Dated As Date
    Public Property Text As String = ""
    ''' <summary>The translation of Text; "" when there is none.</summary>
    Public Property Translated As String = ""
    ''' <summary>The text in the operator's language (used in previews).</summary>
    Public Property LocalLanguageText As String = ""
    Public Property VisitorName As String = ""
    Public Property OperatorName As String = ""
    Public Property FileURL As String = ""
    ''' <summary>The two-factor code sent to the address in this line (written by the client).</summary>
    Public Property TwoFactorCode As String = ""
    Public Property IsOperator As Boolean
    Public Property IsServerMessage As Boolean
    Public Property IsTransferLine As Boolean
    Public Property IsPreviousOperatorLine As Boolean
    Public Property IsLeftMessage As Boolean
    Public Property IsFinish As Boolean
    Public Property IsLink As Boolean
    ''' <summary>A note made on this client, never sent to the visitor.</summary>
    Public Property IsLocal As Boolean
    Public Property IsMarkDown As Boolean
    ''' <summary>Not yet drawn; the client clears it after drawing.</summary>
    Public Property IsNew As Boolean
    ''' <summary>Not yet drawn in the supervisor's listen view; the client clears it.</summary>
    Public Property IsNewForListen As Boolean
    ''' <summary>Changed since drawn; the client clears it after redrawing.</summary>
    Public Property IsUpdated As Boolean
    Public Property Whispered As Boolean
    ''' <summary>Set by core once the visitor has entered the TwoFactorCode in the chat.</summary>
    Public Property IsEmailValidated As Boolean
    ''' <summary>The server's number of the line (0 for lines made here); a line already held is not added twice.</summary>
    Friend Property LineID As Integer

    Public Sub New(Dated As Date)
        Me.Dated = Dated
    End Sub

    Public ReadOnly Property HasEmails As Boolean
        Get
            Return Globals.ExtractFirstEmailAddress(Text).Length > 0
        End Get
    End Property

    Public ReadOnly Property HasLinks As Boolean
        Get
            Return Globals.ExtractURLs(Text, True).Count > 0
        End Get
    End Property

    ''' <summary>Some word of the line (or, in non-Latin text, some part of it) is a canned-response keyword.</summary>
    Public ReadOnly Property ContainsAnyCannedKeywords As Boolean
        Get
            Dim Keywords As List(Of String) = CannedKeywords()
            If Keywords.Count = 0 Then Return False
            If HasNonLatin(Text) Then Return Keywords.Any(Function(K) Text.Contains(K))
            Return Words(Text).Any(Function(W) Keywords.Contains(W, StringComparer.CurrentCultureIgnoreCase))
        End Get
    End Property

    ''' <summary>The word is one of the canned-response keywords (case-insensitive).</summary>
    Public Function ContainsCannedKeyword(Word As String) As Boolean
        If String.IsNullOrEmpty(Word) Then Return False
        Return CannedKeywords().Contains(Word.Trim, StringComparer.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' The line's time for display: the time alone when the line is from today or from the day the
    ''' chat started; "Yesterday" (which the client translates) when ShowYesterday and the line is
    ''' from yesterday; otherwise the date and the time.
    ''' </summary>
    Public Function LineTime(ChatStarted As Date, Optional ShowYesterday As Boolean = False) As String
        Dim Today As Date = Now.Date
        If Dated.Date = Today Then Return Dated.ToShortTimeString
        If ShowYesterday AndAlso Dated.Date = Today.AddDays(-1) Then Return "Yesterday"
        If Dated.Date = ChatStarted.Date Then Return Dated.ToShortTimeString
        Return Dated.ToShortDateString & " " & Dated.ToShortTimeString
    End Function

    ''' <summary>The keywords of all canned responses: each response's Keywords split on commas, trimmed.</summary>
    Friend Shared Function CannedKeywords(Optional Responses As clsCannedResponses = Nothing) As List(Of String)
        If Responses Is Nothing AndAlso Globals.ThisServer IsNot Nothing Then Responses = Globals.ThisServer.CannedResponses
        Dim Keywords As New List(Of String)
        If Responses Is Nothing Then Return Keywords
        For Each R As clsCannedResponse In Responses.Responses
            For Each K As String In R.Keywords.Split(","c)
                K = K.Trim
                If K.Length > 0 AndAlso Not Keywords.Contains(K) Then Keywords.Add(K)
            Next
        Next
        Return Keywords
    End Function

    ''' <summary>Text with a character past Latin Extended-B (U+024F), where words are not space-separated; the client uses the same test.</summary>
    Friend Shared Function HasNonLatin(Text As String) As Boolean
        Return Text.Any(Function(C) Convert.ToInt32(C) > 591)
    End Function

    Private Shared Function Words(Text As String) As IEnumerable(Of String)
        Return System.Text.RegularExpressions.Regex.Split(Text, "[^\p{L}\p{N}'\-]+").Where(Function(W) W.Length > 1)
    End Function
End Class
