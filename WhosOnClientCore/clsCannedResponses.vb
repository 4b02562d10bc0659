' The canned-response tree (global responses under Root, the operator's own under MyRoot, ID "9999") with lookups and sent counts.
Public Class clsCannedResponses
    Public Const MyRootID As String = "9999"

    Private ReceivedFlag As Boolean
    Private ReceivedAt As Date

    ''' <summary>Set by the server side once the responses are loaded; setting it True starts MinutesSinceLastReceived.</summary>
    Public Property Received As Boolean
        Get
            Return ReceivedFlag
        End Get
        Set(value As Boolean)
            ReceivedFlag = value
            If value Then ReceivedAt = Now
        End Set
    End Property

    Public Property Changed As Boolean
    Public Property SentCountsChanged As Boolean
    Public Property Root As clsCannedResponse
    Public Property MyRoot As clsCannedResponse
    ''' <summary>All responses, parents before their children once BuildTree has run.</summary>
    Public Property Responses As New List(Of clsCannedResponse)

    Public ReadOnly Property MinutesSinceLastReceived As Integer
        Get
            If Not Received Then Return Integer.MaxValue
            Return CInt(Math.Min(Now.Subtract(ReceivedAt).TotalMinutes, Integer.MaxValue))
        End Get
    End Property

    ''' <summary>
    ''' The sent counts of all responses sent at least once, for the client to keep per server. Format, one record per
    ''' response, written with clsXML and no line breaks (the client separates servers with "|", which never occurs here):
    ''' &lt;Sent&gt;&lt;ID&gt;12&lt;/ID&gt;&lt;Count&gt;3&lt;/Count&gt;&lt;Last&gt;2024-05-01 14:03:00&lt;/Last&gt;&lt;/Sent&gt;...
    ''' Setting it applies the counts to the responses loaded now; unknown IDs are skipped.
    ''' </summary>
    Public Property SentCountData As String
        Get
            Dim X = clsRecordText.NewWriter
            For Each R In Responses.Where(Function(C) C.SentCount > 0)
                X.XMLSectionStart("Sent")
                X.Append(R.ID, "ID")
                X.Append(R.SentCount, "Count")
                X.Append(clsRecordText.DateText(R.SentLast), "Last")
                X.XMLSectionEnd("Sent")
            Next
            Return X.GetXML
        End Get
        Set(value As String)
            For Each Rec In clsRecordText.Records(value, "Sent")
                Dim R = ResponseFromID(clsRecordText.Field(Rec, "ID"))
                If R IsNot Nothing Then
                    R.SentCount = CInt(Val(clsRecordText.Field(Rec, "Count")))
                    R.SentLast = clsRecordText.ParseDate(clsRecordText.Field(Rec, "Last"))
                End If
            Next
        End Set
    End Property

    ''' <summary>Adds a response, or updates the one with its ID in place, and relinks the tree.</summary>
    Public Sub Add(CR As clsCannedResponse)
        Dim Existing = ResponseFromID(CR.ID)
        If Existing Is Nothing Then
            Responses.Add(CR)
        ElseIf Existing IsNot CR Then
            Responses(Responses.IndexOf(Existing)) = CR
        End If
        BuildTree()
        Changed = True
    End Sub

    ''' <summary>
    ''' Links each response under the one named by its ParentID, finds Root (IsRoot, not "my") and MyRoot (ID "9999"),
    ''' and orders Responses parents first, which the client's tree filling relies on.
    ''' </summary>
    Public Sub BuildTree()
        Dim ByID As New Dictionary(Of String, clsCannedResponse)
        For Each R In Responses
            R.Children.Clear()
            If R.ID.Length > 0 AndAlso Not ByID.ContainsKey(R.ID) Then ByID(R.ID) = R
        Next
        Root = Responses.FirstOrDefault(Function(R) R.IsRoot And R.ID <> MyRootID)
        MyRoot = Responses.FirstOrDefault(Function(R) R.ID = MyRootID)
        Dim TopLevel As New List(Of clsCannedResponse)
        For Each R In Responses
            Dim Parent As clsCannedResponse = Nothing
            If R.ParentID.Length > 0 AndAlso R.ParentID <> R.ID AndAlso ByID.TryGetValue(R.ParentID, Parent) Then
                Parent.Children.Add(R)
            Else
                TopLevel.Add(R)
            End If
        Next
        Dim Ordered As New List(Of clsCannedResponse)
        Dim Seen As New HashSet(Of clsCannedResponse)
        For Each R In TopLevel
            AddInOrder(R, Ordered, Seen)
        Next
        ' Responses caught in a parent loop are reached from no top-level one; keep them at the end.
        For Each R In Responses
            AddInOrder(R, Ordered, Seen)
        Next
        Responses.Clear()
        Responses.AddRange(Ordered)
    End Sub

    Private Shared Sub AddInOrder(R As clsCannedResponse, Ordered As List(Of clsCannedResponse), Seen As HashSet(Of clsCannedResponse))
        If Not Seen.Add(R) Then Exit Sub
        Ordered.Add(R)
        For Each C In R.Children
            AddInOrder(C, Ordered, Seen)
        Next
    End Sub

    ''' <summary>Forgets which responses the client's tree has placed, before it fills the tree again.</summary>
    Public Sub ClearTree()
        For Each R In Responses
            R.NodeAdded = False
        Next
    End Sub

    Public Sub DeleteForID(ID As String)
        Dim R = ResponseFromID(ID)
        If R Is Nothing Then Exit Sub
        Responses.Remove(R)
        BuildTree()
        Changed = True
    End Sub

    Public Function ResponseFromID(ID As String) As clsCannedResponse
        Return Responses.FirstOrDefault(Function(R) R.ID = ID)
    End Function

    ''' <summary>The response whose text is Text (case and outer spaces ignored); with MyCannedOnly only the operator's own.</summary>
    Public Function ResponseForText(Text As String, MyCannedOnly As Boolean) As clsCannedResponse
        Return Responses.FirstOrDefault(Function(R) (R.IsMyCanned Or Not MyCannedOnly) AndAlso String.Equals(R.Response.Trim, Text.Trim, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>A response that attaches the uploaded file with this hashed name.</summary>
    Public Function ResponseForFileName(HashedFileName As String) As clsCannedResponse
        Return Responses.FirstOrDefault(Function(R) clsPreviousChat.SplitNames(R.Attachments).Contains(HashedFileName, StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>For auto-answers: a response for the site whose subject is the line's text, ignoring case and end punctuation.</summary>
    Public Function ResponseMatchingSubjectForChatLine(Line As clsChatLine, Site As clsSite) As clsCannedResponse
        If Line Is Nothing Then Return Nothing
        Dim Asked = Normalised(Line.Text)
        If Asked.Length = 0 Then Return Nothing
        Return Responses.FirstOrDefault(Function(R) R.Response.Length > 0 AndAlso Normalised(R.Subject) = Asked AndAlso (Site Is Nothing OrElse R.AvailableForSite(Site.SiteKey)))
    End Function

    ''' <summary>Responses that must be typed in full: subject or a keyword begins with FirstChar followed by SearchText. Never Nothing.</summary>
    Public Function ListStartingWith(FirstChar As String, SearchText As String) As List(Of clsCannedResponse)
        Dim Start = FirstChar & SearchText
        Return Responses.Where(Function(R) R.Subject.StartsWith(Start, StringComparison.OrdinalIgnoreCase) OrElse R.KeywordList.Any(Function(K) K.StartsWith(Start, StringComparison.OrdinalIgnoreCase))).ToList
    End Function

    ''' <summary>Responses with a keyword that begins with SearchText. Never Nothing.</summary>
    Public Function ListContainingKeywordsBeginningWith(SearchText As String) As List(Of clsCannedResponse)
        Return Responses.Where(Function(R) R.KeywordList.Any(Function(K) K.StartsWith(SearchText, StringComparison.OrdinalIgnoreCase))).ToList
    End Function

    Private Shared Function Normalised(Text As String) As String
        Return Text.Trim.TrimEnd("?"c, "!"c, "."c, " "c).ToLowerInvariant
    End Function
End Class
