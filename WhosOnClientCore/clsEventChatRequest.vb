' Argument of clsServer.ChatRequest: a visitor (or a transfer) asks for a chat.
Public Class clsEventChatRequest
    Public Property Connection As Integer
    Public Property VisitorName As String = ""
    Public Property FromSite As clsSite
    Public Property Department As String = ""
    Public Property IsTransfer As Boolean
    Public Property TransferMessage As String = ""
    Public Property IsAutoAccept As Boolean
End Class
