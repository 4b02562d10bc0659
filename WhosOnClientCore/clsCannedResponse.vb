' One canned response, or a folder of them, in the canned-response tree.
Public Class clsCannedResponse
    Public Property ID As String = ""
    Public Property ParentID As String = ""
    Public Property SkillID As String = ""
    ''' <summary>Comma-separated site keys the response is for; "" = every site.</summary>
    Public Property SiteKeys As String = ""
    Public Property Subject As String = ""
    Public Property Response As String = ""
    ''' <summary>Comma-separated keywords.</summary>
    Public Property Keywords As String = ""
    ''' <summary>Hashed file names of attached uploaded files, comma separated.</summary>
    Public Property Attachments As String = ""
    Public Property IsRoot As Boolean
    Public Property IsMyCanned As Boolean
    Public Property Children As New List(Of clsCannedResponse)
    Public Property NodeAdded As Boolean
    Public Property IsTreeExpanded As Boolean
    Public Property SentCount As Integer
    Public Property SentLast As Date

    Public ReadOnly Property HasAttachments As Boolean
        Get
            Return Attachments.Length > 0
        End Get
    End Property

    Public ReadOnly Property HasChildren As Boolean
        Get
            Return Children.Count > 0
        End Get
    End Property

    Public ReadOnly Property SubjectOrResponse As String
        Get
            Return If(Subject.Length > 0, Subject, Response)
        End Get
    End Property

    Public ReadOnly Property ResponseOrSubject As String
        Get
            Return If(Response.Length > 0, Response, Subject)
        End Get
    End Property

    Friend ReadOnly Property KeywordList As List(Of String)
        Get
            Return clsPreviousChat.SplitNames(Keywords)
        End Get
    End Property

    Public Function AvailableForSite(SiteKey As String) As Boolean
        Return SiteKeys.Trim.Length = 0 OrElse clsPreviousChat.SplitNames(SiteKeys).Contains(SiteKey.Trim)
    End Function

    ''' <summary>True when any of the words is one of the keywords or appears in the subject or response.</summary>
    Public Function ContainsKeywords(Words As List(Of String)) As Boolean
        Return Words IsNot Nothing AndAlso Words.Any(Function(W) MatchesWord(W))
    End Function

    ''' <summary>True when every (non-empty) word matches as in ContainsKeywords.</summary>
    Public Function ContainsAllKeywords(Words As List(Of String)) As Boolean
        If Words Is Nothing Then Return False
        Dim Used = Words.Where(Function(W) W.Trim.Length > 0).ToList
        Return Used.Count > 0 AndAlso Used.All(Function(W) MatchesWord(W))
    End Function

    ''' <summary>True when Text is empty or this response or any below it contains Text, so the filtered tree keeps the path to a match.</summary>
    Public Function ContainsChildrenContains(Text As String) As Boolean
        Return ContainsChildrenContains(Text, New HashSet(Of clsCannedResponse))
    End Function

    Private Function ContainsChildrenContains(Text As String, Seen As HashSet(Of clsCannedResponse)) As Boolean
        If Text Is Nothing OrElse Text.Length = 0 Then Return True
        If Not Seen.Add(Me) Then Return False
        If HasText(Subject, Text) Or HasText(Response, Text) Or HasText(Keywords, Text) Then Return True
        Return Children.Any(Function(C) C.ContainsChildrenContains(Text, Seen))
    End Function

    Private Function MatchesWord(Word As String) As Boolean
        Word = Word.Trim
        If Word.Length = 0 Then Return False
        Return KeywordList.Contains(Word, StringComparer.OrdinalIgnoreCase) OrElse HasText(Subject, Word) OrElse HasText(Response, Word)
    End Function

    Friend Shared Function HasText(Text As String, Part As String) As Boolean
        Return Text.IndexOf(Part, StringComparison.OrdinalIgnoreCase) >= 0
    End Function
End Class
