' The open (or, as clsServer.ClosedChats, the closed) chats, keyed by ChatUID or "^" & connection for chats with other operators.
Public Class ChattingVisitors

    ''' <summary>The key prefix of operator-to-operator chats: "^" &amp; the other operator's connection.</summary>
    Friend Const OperatorKeyPrefix As String = "^"

    Public ReadOnly Property Dictionary As New Dictionary(Of String, clsChattingVisitor)

    ''' <summary>The chat with this key; Nothing when absent.</summary>
    Default Public ReadOnly Property Item(ChatUID As String) As clsChattingVisitor
        Get
            Return Dictionary.ValueOrNothing(ChatUID)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Dictionary.Count
        End Get
    End Property

    ''' <summary>Display order: by StartDate, oldest first, then by key.</summary>
    Public ReadOnly Property Ordered As List(Of KeyValuePair(Of String, clsChattingVisitor))
        Get
            Return Dictionary.OrderBy(Function(KV) KV.Value.StartDate).ThenBy(Function(KV) KV.Key, StringComparer.Ordinal).ToList
        End Get
    End Property

    ''' <summary>Open visitor chats the logged-in operator is having.</summary>
    Public ReadOnly Property CountMyActiveChats As Integer
        Get
            Return Dictionary.Values.Where(Function(CV) IsMyActiveChat(CV)).Count
        End Get
    End Property

    ''' <summary>Chats that need me: offered and not taken (not queued), or mine with the visitor waiting for my reply.</summary>
    Public ReadOnly Property CountWaitingForMe As Integer
        Get
            Return Dictionary.Values.Where(Function(CV) IsWaitingForMe(CV)).Count
        End Get
    End Property

    ''' <summary>Some visitor chat nobody has taken yet (queued ones included).</summary>
    Public ReadOnly Property SomeWaiting As Boolean
        Get
            Return Dictionary.Values.Any(Function(CV) IsWaiting(CV))
        End Get
    End Property

    Public ReadOnly Property SomeWaitingForMe As Boolean
        Get
            Return Dictionary.Values.Any(Function(CV) IsWaitingForMe(CV))
        End Get
    End Property

    Public ReadOnly Property SomeWaitingOrActive As Boolean
        Get
            Return Dictionary.Values.Any(Function(CV) IsWaiting(CV) Or IsMyActiveChat(CV))
        End Get
    End Property

    ''' <summary>Some chat whose required wrap-up is not done.</summary>
    Public ReadOnly Property SomeWaitingForWrapUp As Boolean
        Get
            Return Dictionary.Values.Any(Function(CV) Not CV.IsOtherOperator And CV.Chat.IsWaitingForWrapUp)
        End Get
    End Property

    Public ReadOnly Property SomeVideoChatting As Boolean
        Get
            Return Dictionary.Values.Any(Function(CV) CV.VideoChatActive)
        End Get
    End Property

    ''' <summary>The chat with this ChatUID (operator chats included); Nothing when absent.</summary>
    Public Function ChattingVisitorFromChatUID(ChatUID As String) As clsChattingVisitor
        If String.IsNullOrEmpty(ChatUID) Then Return Nothing
        Return Item(ChatUID)
    End Function

    ''' <summary>The open visitor chat of this visitor connection; Nothing when none.</summary>
    Public Function ActiveChatFromConnection(Connection As Integer) As clsChattingVisitor
        Return Dictionary.Values.FirstOrDefault(Function(CV) Not CV.IsOtherOperator And Not CV.IsRemoved And CV.Chat.IsActive And CV.Connection = Connection)
    End Function

    ''' <summary>The chat that has waited longest for an operator (queued ones last); Nothing when none waits.</summary>
    Public Function ChattingVisitorFromOldestWaiting() As clsChattingVisitor
        Return Dictionary.Values.Where(Function(CV) IsWaiting(CV)).OrderBy(Function(CV) CV.QueuePosition > 0).ThenBy(Function(CV) CV.StartDate).FirstOrDefault
    End Function

    ''' <summary>
    ''' The chat with another operator, keyed "^" &amp; their connection; created (and added) when
    ''' there is none yet. FromChat is True when opened from within a chat (inline), False from the
    ''' operator list; the entry is the same either way.
    ''' </summary>
    Public Function AddChatWithOperator(Op As clsConnectedUser, FromChat As Boolean) As clsChattingVisitor
        If Op Is Nothing Then Return Nothing
        Dim Key As String = OperatorKeyPrefix & Op.Connection.ToString
        Dim CV As clsChattingVisitor = Item(Key)
        If CV IsNot Nothing Then Return CV
        CV = New clsChattingVisitor(Globals.ThisServer) With {
            .ChatUID = Key,
            .Connection = Op.Connection,
            .IsOtherOperator = True,
            .VisitorName = Op.FullName,
            .IsOtherOperatorUsername = Op.UserName,
            .StartDate = Now}
        CV.Chat.IsOtherOperator = True
        CV.Chat.IsActive = True
        CV.Chat.HasStartedChatting = True
        CV.Chat.DateStarted = CV.StartDate
        Dictionary(Key) = CV
        Return CV
    End Function

    Public Function NextMyChattingVisitor(Current As clsChattingVisitor) As clsChattingVisitor
        Return Neighbour(Current, 1, AddressOf IsMyActiveChat)
    End Function

    Public Function PreviousMyChattingVisitor(Current As clsChattingVisitor) As clsChattingVisitor
        Return Neighbour(Current, -1, AddressOf IsMyActiveChat)
    End Function

    Public Function NextMyChattingOperator(Current As clsChattingVisitor) As clsChattingVisitor
        Return Neighbour(Current, 1, AddressOf IsOperatorChat)
    End Function

    Public Function PreviousMyChattingOperator(Current As clsChattingVisitor) As clsChattingVisitor
        Return Neighbour(Current, -1, AddressOf IsOperatorChat)
    End Function

    Public Sub RemoveChat(ChatUID As String)
        If ChatUID IsNot Nothing Then Dictionary.Remove(ChatUID)
    End Sub

    ''' <summary>
    ''' The chat Offset places from Current among those that pass Test, in Ordered order, wrapping
    ''' round; the first (or last) when Current is not among them; Nothing when no other chat passes.
    ''' </summary>
    Private Function Neighbour(Current As clsChattingVisitor, Offset As Integer, Test As Func(Of clsChattingVisitor, Boolean)) As clsChattingVisitor
        Dim Chats As List(Of clsChattingVisitor) = Ordered.Select(Function(KV) KV.Value).Where(Test).ToList
        Dim Pos As Integer = Chats.IndexOf(Current)
        If Pos < 0 Then
            If Chats.Count = 0 Then Return Nothing
            Return If(Offset > 0, Chats.First, Chats.Last)
        End If
        If Chats.Count < 2 Then Return Nothing
        Return Chats((Pos + Offset + Chats.Count) Mod Chats.Count)
    End Function

    Private Shared Function IsMyActiveChat(CV As clsChattingVisitor) As Boolean
        Return Not CV.IsOtherOperator And Not CV.IsRemoved And CV.Chat.IsActive And CV.TalkingToMe
    End Function

    Private Shared Function IsOperatorChat(CV As clsChattingVisitor) As Boolean
        Return CV.IsOtherOperator And Not CV.IsRemoved
    End Function

    Private Shared Function IsWaiting(CV As clsChattingVisitor) As Boolean
        Return Not CV.IsOtherOperator And Not CV.IsRemoved And CV.Chat.IsActive And CV.TalkingToConnection = 0
    End Function

    Private Shared Function IsWaitingForMe(CV As clsChattingVisitor) As Boolean
        Return (IsWaiting(CV) And CV.QueuePosition = 0) Or (IsMyActiveChat(CV) AndAlso CV.Chat.IsWaitingForResponse)
    End Function
End Class
