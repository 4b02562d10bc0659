' Events of a chat that the operator's side reports to the server (clsServer.SendChatEvent).
Public Class clsChatEvent
    Public Enum ChatEvent
        CobrowseStarted
        CobrowseEnded
    End Enum
End Class
