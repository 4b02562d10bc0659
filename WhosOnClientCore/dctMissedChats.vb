' The missed chats of the session, keyed by ChatUID (clsServer.MissedChats).
Public Class dctMissedChats

    Public ReadOnly Property Dictionary As New Dictionary(Of String, clsChatMissed)

    Default Public ReadOnly Property Item(ChatUID As String) As clsChatMissed
        Get
            Return MissedChatFromChatUID(ChatUID)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Dictionary.Count
        End Get
    End Property

    ''' <summary>Nothing when absent.</summary>
    Public Function MissedChatFromChatUID(ChatUID As String) As clsChatMissed
        Return Dictionary.ValueOrNothing(ChatUID)
    End Function

    ''' <summary>Some missed chat nobody has started to answer yet.</summary>
    Public ReadOnly Property AnyWaiting As Boolean
        Get
            Return Dictionary.Values.Any(Function(M) Not M.ResponseStarted And Not M.CallbackStarted)
        End Get
    End Property

    ''' <summary>Some requested callback is not started yet (due or not).</summary>
    Public ReadOnly Property AnyCallBacksWaiting As Boolean
        Get
            Return Dictionary.Values.Any(Function(M) M.IsCallbackWaiting)
        End Get
    End Property

    ''' <summary>Some requested callback is due now.</summary>
    Public ReadOnly Property AnyCallBacksReady As Boolean
        Get
            Return Dictionary.Values.Any(Function(M) M.IsCallbackReady)
        End Get
    End Property

    ''' <summary>The oldest due callback not yet shown to the operator; Nothing when none.</summary>
    Public ReadOnly Property FirstCallbackNotNotified As clsChatMissed
        Get
            Return Dictionary.Values.Where(Function(M) M.IsCallbackReady And Not M.NotificationSent).OrderBy(Function(M) M.CallbackTime).FirstOrDefault()
        End Get
    End Property
End Class
