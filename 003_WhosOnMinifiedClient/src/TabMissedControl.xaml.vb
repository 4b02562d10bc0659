' The Missed tab's header in MainWindow: its icon and name, and a dot while missed chats or call-backs wait.
Public Class TabMissedControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
