' The Chats tab's header in MainWindow: its icon and name, and a dot while chats wait or are active.
Public Class TabChatsControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
