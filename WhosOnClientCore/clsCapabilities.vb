' What the connected server's version supports (clsServer.Capabilities).
Public Class clsCapabilities
    Public Property Version18 As Boolean
    Public Property Version19 As Boolean
    Public Property IsOnecallServer As Boolean
End Class
