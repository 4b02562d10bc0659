' A chat: its lines, surveys, wrap-up and state (clsChattingVisitor.Chat, clsPreviousChat.Chat).
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class clsChat
    Public ReadOnly Property MyServer As clsServer
    Public Property Username As String = ""
    Public Property EmailAddress As String = ""
    Public Property PhoneNumber As String = ""
    Public Property IPAddress As String = ""
    ''' <summary>The visitor's language code, e.g. "fr".</summary>
    Public Property Language As String = ""
    ''' <summary>Translation on (set by the client for pre-19 servers).</summary>
    Public Property Translation As Boolean
    Public Property DateStarted As Date
    Public Property DateFinished As Date
    ''' <summary>Kept by the client to time a visitor's wait for a reply.</summary>
    Public Property WaitingSince As Date
    Public Property IsActive As Boolean
    Public Property IsClosed As Boolean
    Public Property IsClosing As Boolean
    Public Property IsPrevious As Boolean
    Public Property IsOtherOperator As Boolean
    Public Property IsMonitoredByMe As Boolean
    Public Property IsChatWasAquired As Boolean
    Public Property IsTransferredOut As Boolean
    Public Property IsFinishedByVisitor As Boolean
    Public Property IsVisitorTyping As Boolean
    Private mIsOperatorTyping As Boolean
    ''' <summary>Set by the client while the operator types; a change goes to the chat server, so the visitor or the other operator sees it.</summary>
    Public Property IsOperatorTyping As Boolean
        Get
            Return mIsOperatorTyping
        End Get
        Set(value As Boolean)
            If value = mIsOperatorTyping Then Return
            mIsOperatorTyping = value
            If MyServer IsNot Nothing Then MyServer.SendOperatorTyping(Me)
        End Set
    End Property
    Public Property IsOtherOperatorTyping As Boolean
    ''' <summary>An operator took the chat (False for a chat that was missed).</summary>
    Public Property HasStartedChatting As Boolean
    Public Property HasBeenRead As Boolean
    ''' <summary>What the visitor is typing, before it is sent.</summary>
    Public Property PreviewMessage As String = ""
    Public Property ChatLines As List(Of clsChatLine)
    Public Property CurrentOperatorTypedText As String = ""
    Public Property CurrentOperatorTypedTextCaretPosition As Integer
    Public Property CurrentOperatorTypedTextSelection As String = ""
    Public Property CurrentOperatorLastKeyPress As Date
    Public Property PreChatSurvey As clsChatSurvey
    Public Property PostChatSurvey As clsChatSurvey
    Public Property ChatVisitDetail As clsVisitDetail
    Public Property VisitDetailReceived As Boolean
    ''' <summary>The visitor on the site's visitor list, Nothing when not known.</summary>
    Public Property Visitor As clsVisitor
    Public Property WrapUp As clsChatWrapUp
    Public Property Tags As List(Of String)
    Public Property Notes As String = ""
    Public Property KeyWords As List(Of clsChatKeyword)
    Public Property Suggestions As List(Of String)
    Public Property LastServerSuggestion As String = ""
    Public Property LastServerSuggestionAttachment As String = ""
    Public Property SentimentScore As Integer
    Public Property SaveToCRM As Boolean
    Public Property SaveToCRMButtonClicked As Boolean
    Public Property DataURL As String = ""
    Public Property TranscriptURL As String = ""
    Public Property ChatDownloadURL As String = ""

    ''' <summary>A chat of Server (Globals.ThisServer when none is given).</summary>
    Public Sub New(Optional Server As clsServer = Nothing)
        MyServer = If(Server, Globals.ThisServer)
        ChatLines = New List(Of clsChatLine)
        PreChatSurvey = New clsChatSurvey
        PostChatSurvey = New clsChatSurvey
        ChatVisitDetail = New clsVisitDetail
        WrapUp = New clsChatWrapUp
        Tags = New List(Of String)
        KeyWords = New List(Of clsChatKeyword)
        Suggestions = New List(Of String)
    End Sub

    ''' <summary>The name of Language in that language's own tongue, or the code itself when it is no known culture.</summary>
    Public ReadOnly Property LanguageName As String
        Get
            Return NativeLanguageName(Language)
        End Get
    End Property

    ''' <summary>How long the chat has run: until DateFinished once finished, until now while active.</summary>
    Public ReadOnly Property Duration As String
        Get
            If DateStarted = Date.MinValue Then Return ""
            Dim Ended As Date = If(DateFinished > DateStarted, DateFinished, Now)
            Return Globals.DurationFromSeconds(CInt((Ended - DateStarted).TotalSeconds))
        End Get
    End Property

    ''' <summary>Still open and no operator has taken it.</summary>
    Public ReadOnly Property ChatWaitingForOperator As Boolean
        Get
            Return IsActive And Not HasStartedChatting
        End Get
    End Property

    ''' <summary>The wrap-up is required and not done yet.</summary>
    Public ReadOnly Property IsWaitingForWrapUp As Boolean
        Get
            Return WrapUp.Required And Not WrapUp.Done
        End Get
    End Property

    ''' <summary>The last line the visitor wrote; Nothing when none.</summary>
    Public ReadOnly Property LastVisitorLine As clsChatLine
        Get
            Return ChatLines.LastOrDefault(Function(L) IsVisitorMessage(L))
        End Get
    End Property

    ''' <summary>The chat is open and its last message is the visitor's, so it waits for an operator's reply.</summary>
    Public ReadOnly Property IsWaitingForResponse As Boolean
        Get
            If Not IsActive Then Return False
            Dim Last As clsChatLine = ChatLines.LastOrDefault(Function(L) IsVisitorMessage(L) Or IsOperatorMessage(L))
            Return Last IsNot Nothing AndAlso IsVisitorMessage(Last)
        End Get
    End Property

    ''' <summary>An operator has written a message to the visitor.</summary>
    Public ReadOnly Property HasSentMessage As Boolean
        Get
            Return ChatLines.Any(Function(L) IsOperatorMessage(L))
        End Get
    End Property

    ''' <summary>
    ''' Keywords of the canned responses that occur in the chat's last line, longest first. For
    ''' text without spaces between words (e.g. Chinese), where KeyWords finds nothing; matching is
    ''' by plain containment, as the client highlights such text.
    ''' </summary>
    Public Function NonLatinKeyWords(CR As clsCannedResponses) As List(Of clsChatKeyword)
        Dim Result As New List(Of clsChatKeyword)
        Dim Last As clsChatLine = ChatLines.LastOrDefault
        If Last Is Nothing OrElse CR Is Nothing Then Return Result
        For Each K As String In clsChatLine.CannedKeywords(CR).OrderByDescending(Function(W) W.Length)
            If Last.Text.Contains(K) Then Result.Add(New clsChatKeyword With {.Word = K, .HasCannedResponse = True})
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Fills the placeholders {ip}, {username}, {email}, {operatorname} and {operatorusername}
    ''' (any case) from this chat and the logged-in operator.
    ''' </summary>
    Public Function ChatTextReplacements(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Text = ReplaceAny(Text, "{ip}", IPAddress)
        Text = ReplaceAny(Text, "{username}", Username)
        Text = ReplaceAny(Text, "{email}", EmailAddress)
        Return OperatorReplacements(Text, MyServer)
    End Function

    ''' <summary>Adds a note of this client's own (IsLocal) or an operator line, marked new so the client draws it.</summary>
    Public Sub AddLine(Text As String, IsLocal As Boolean)
        Dim Line As New clsChatLine(Now) With {.Text = Text, .IsOperator = True, .IsLocal = IsLocal, .IsNew = True}
        If MyServer IsNot Nothing Then Line.OperatorName = MyServer.MyConnectedUser.MyName
        ChatLines.Add(Line)
    End Sub

    ''' <summary>
    ''' Plain-text transcript, one line per message: "[time] name: text (translation)". Lines the
    ''' visitor never saw (whispers, local notes) are left out.
    ''' </summary>
    Public ReadOnly Property ToText As String
        Get
            Dim SB As New StringBuilder
            For Each L As clsChatLine In TranscriptLines()
                Dim Name As String = LineName(L)
                SB.Append("[" & L.Dated.ToString("HH:mm:ss") & "] ")
                If Name.Length > 0 Then SB.Append(Name & ": ")
                SB.Append(L.Text)
                If L.IsLink AndAlso L.FileURL.Length > 0 AndAlso Not L.Text.Contains(L.FileURL) Then SB.Append(" " & L.FileURL)
                If L.Translated.Length > 0 Then SB.Append(" (" & L.Translated & ")")
                SB.Append(vbCrLf)
            Next
            Return SB.ToString
        End Get
    End Property

    ''' <summary>
    ''' HTML transcript with the lines of ToText. FullDocument (True for PDF and file saves) gives a
    ''' whole page; False a fragment for a mail body. Every character outside ASCII is written as an
    ''' entity, because the client saves the HTML with ASCII encoding. The other arguments are
    ''' always empty/False at the callers; their meaning is unknown and they are not used.
    ''' </summary>
    Public Function ChatHTML(Optional FullDocument As Boolean = False, Optional p2 As String = "", Optional p3 As String = "", Optional p4 As Boolean = False, Optional p5 As String = "") As String
        Dim SB As New StringBuilder
        If FullDocument Then
            SB.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Chat</title>")
            SB.Append("<style>body{font-family:Segoe UI,Arial,sans-serif;font-size:10pt}.time{color:#888}.operator b{color:#1f5fa8}.system{color:#666;font-style:italic}</style>")
            SB.Append("</head><body>")
        End If
        SB.Append("<div class=""chat"">")
        For Each L As clsChatLine In TranscriptLines()
            Dim Name As String = LineName(L)
            Dim Kind As String = If(Name.Length = 0, "system", If(L.IsOperator, "operator", "visitor"))
            SB.Append("<p class=""" & Kind & """><span class=""time"">" & L.Dated.ToString("HH:mm:ss") & "</span> ")
            If Name.Length > 0 Then SB.Append("<b>" & HtmlText(Name) & ":</b> ")
            If L.IsLink AndAlso L.FileURL.Length > 0 Then
                SB.Append("<a href=""" & HtmlText(L.FileURL) & """>" & HtmlText(If(L.Text.Length > 0, L.Text, L.FileURL)) & "</a>")
            Else
                SB.Append(HtmlText(L.Text))
            End If
            If L.Translated.Length > 0 Then SB.Append("<br><i>(" & HtmlText(L.Translated) & ")</i>")
            SB.Append("</p>")
        Next
        SB.Append("</div>")
        If FullDocument Then SB.Append("</body></html>")
        Return SB.ToString
    End Function

    Private Function TranscriptLines() As IEnumerable(Of clsChatLine)
        Return ChatLines.Where(Function(L) Not L.Whispered And Not L.IsLocal)
    End Function

    ' Server, transfer and finish lines carry no speaker.
    Private Shared Function LineName(L As clsChatLine) As String
        If L.IsServerMessage Or L.IsTransferLine Or L.IsFinish Then Return ""
        Return If(L.IsOperator, L.OperatorName, L.VisitorName)
    End Function

    Private Shared Function IsVisitorMessage(L As clsChatLine) As Boolean
        Return Not L.IsOperator And Not L.IsServerMessage And Not L.IsTransferLine And Not L.IsFinish And Not L.IsLocal
    End Function

    Private Shared Function IsOperatorMessage(L As clsChatLine) As Boolean
        Return L.IsOperator And Not L.IsServerMessage And Not L.IsLocal And Not L.Whispered
    End Function

    ''' <summary>HTML-escaped text, line breaks as &lt;br&gt; and non-ASCII characters as numeric entities.</summary>
    Private Shared Function HtmlText(Text As String) As String
        Dim Encoded As String = WebUtility.HtmlEncode(Text.Replace(vbCrLf, vbLf))
        Dim SB As New StringBuilder
        Dim i As Integer = 0
        While i < Encoded.Length
            Dim C As Char = Encoded(i)
            If C = vbLf Then
                SB.Append("<br>")
            ElseIf Convert.ToInt32(C) > 127 Then
                Dim CodePoint As Integer = Convert.ToInt32(C)
                If Char.IsSurrogatePair(Encoded, i) Then
                    CodePoint = Char.ConvertToUtf32(Encoded, i)
                    i += 1
                End If
                SB.Append("&#" & CodePoint & ";")
            Else
                SB.Append(C)
            End If
            i += 1
        End While
        Return SB.ToString
    End Function

    ''' <summary>Fills {operatorname} and {operatorusername} (any case) from the logged-in operator.</summary>
    Friend Shared Function OperatorReplacements(Text As String, Server As clsServer) As String
        If Server Is Nothing Then Return Text
        Text = ReplaceAny(Text, "{operatorname}", Server.MyConnectedUser.MyName)
        Return ReplaceAny(Text, "{operatorusername}", Server.MyConnectedUser.UserName)
    End Function

    Friend Shared Function ReplaceAny(Text As String, Placeholder As String, Value As String) As String
        Return Regex.Replace(Text, Regex.Escape(Placeholder), If(Value, "").Replace("$", "$$"), RegexOptions.IgnoreCase)
    End Function
End Class
