' A site's (or a visitor's) previous chats keyed by ChatUID, with the per-day lists and totals the site view shows.
Public Class dctPreviousChats
    Public Property Dictionary As New Dictionary(Of String, clsPreviousChat)

    Public ReadOnly Property Count As Integer
        Get
            Return Dictionary.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ChatUID As String) As clsPreviousChat
        Get
            Return Dictionary.ValueOrNothing(ChatUID)
        End Get
    End Property

    ''' <summary>The chats that started on the day of D, oldest first.</summary>
    Public Function ToListForDay(D As Date) As List(Of clsPreviousChat)
        Return Dictionary.Values.Where(Function(P) P.StartDate.Date = D.Date).OrderBy(Function(P) P.StartDate).ToList
    End Function

    Public Function CountForDate(D As Date) As Integer
        Return ToListForDay(D).Count
    End Function

    Public Function CountMissedNotHandledForDate(D As Date) As Integer
        Return ToListForDay(D).Where(Function(P) P.Missed And Not P.MissedChatHandled).Count
    End Function

    ''' <summary>Average wait of the day's taken chats; a missed chat's wait is not a pick-up time.</summary>
    Public Function AverageWaitSecondsForDate(D As Date) As Integer
        Dim Taken = ToListForDay(D).Where(Function(P) Not P.Missed).ToList
        If Taken.Count = 0 Then Return 0
        Return CInt(Taken.Average(Function(P) P.WaitedForSeconds))
    End Function

    ''' <summary>Taken chats whose wait stayed within the site's SLA warning time (the list colours waits above it).</summary>
    Public Function PickedUpOnTime(D As Date) As Integer
        Return ToListForDay(D).Where(Function(P) Not P.Missed AndAlso (P.Site Is Nothing OrElse P.WaitedForSeconds <= P.Site.ChatSLAWarning)).Count
    End Function

    Public Function OperatorNames(D As Date) As List(Of clsPreviousChatNameAndCount)
        Return NameCounts(ToListForDay(D), Function(P) clsPreviousChat.SplitNames(P.TakenByUser))
    End Function

    Public Function DepartmentNames(D As Date) As List(Of clsPreviousChatNameAndCount)
        Return NameCounts(ToListForDay(D), Function(P) clsPreviousChat.SplitNames(P.DepartmentAndSkills))
    End Function

    Public Function VisitorNames(D As Date, ForUserName As String) As List(Of clsPreviousChatNameAndCount)
        Return NameCounts(ForUser(D, ForUserName), Function(P) If(P.VisitorName.Length > 0, {P.VisitorName}, {}))
    End Function

    ''' <summary>One entry per rating value, highest first; "0" counts the chats without a rating.</summary>
    Public Function Ratings(D As Date, ForUserName As String) As List(Of clsPreviousChatNameAndCount)
        Return NameCounts(ForUser(D, ForUserName), Function(P) {P.Rating.ToString}).OrderByDescending(Function(N) CInt(N.Text)).ToList
    End Function

    ''' <summary>One entry per sentiment band, in the bands the list view filters by.</summary>
    Public Function Sentiments(D As Date, ForUserName As String) As List(Of clsPreviousChatNameAndCount)
        Return NameCounts(ForUser(D, ForUserName), Function(P) {SentimentBand(P.SentimentScore)})
    End Function

    Public Shared Function SentimentBand(Score As Integer) As String
        Select Case Score
            Case 0 : Return "None"
            Case 50 To 59 : Return "Neutral"
            Case 60 To 100 : Return "Positive"
            Case Else : Return "Negative"
        End Select
    End Function

    ''' <summary>The day's chats, only those taken by ForUserName when it is given.</summary>
    Private Function ForUser(D As Date, ForUserName As String) As List(Of clsPreviousChat)
        Return ToListForDay(D).Where(Function(P) ForUserName.Length = 0 OrElse P.ContainsTakenByName(ForUserName)).ToList
    End Function

    ''' <summary>Counts the chats per name (a chat counts once per name it has), sorted by name; stats are out of all the chats given.</summary>
    Private Shared Function NameCounts(Chats As List(Of clsPreviousChat), Names As Func(Of clsPreviousChat, IEnumerable(Of String))) As List(Of clsPreviousChatNameAndCount)
        Dim Counts As New Dictionary(Of String, clsPreviousChatNameAndCount)(StringComparer.OrdinalIgnoreCase)
        For Each P In Chats
            For Each N In Names(P).Distinct(StringComparer.OrdinalIgnoreCase)
                If Not Counts.ContainsKey(N) Then Counts(N) = New clsPreviousChatNameAndCount With {.Text = N, .TotalCount = Chats.Count}
                Counts(N).Count += 1
            Next
        Next
        Return Counts.Values.OrderBy(Function(N) N.Text, StringComparer.OrdinalIgnoreCase).ToList
    End Function
End Class
