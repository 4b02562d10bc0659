' Argument of clsServer.Notification: a popup the client shows.
Public Class clsEventNotification
    Public Enum ePopupType
        NotStated
        Chat
        ChatRequest
        TransferRequest
        MonitorRequest
        WaitChat30
        WaitChat60
        Queued
        VisitorNotPicked
        MissedChat
        MissedChatCallBack
        AlertMessage
        LiveMessage
        WhisperedMessage
        TimeoutMessage
        Prompt
        Prospect
        SitePaused
        NotConnected
    End Enum

    Public Property PopupType As ePopupType = ePopupType.NotStated
    Public Property Text As String = ""
    ''' <summary>A ChatUID, a visitor connection number, or "^" &amp; connection for an operator chat.</summary>
    Public Property Link As String = ""
End Class
