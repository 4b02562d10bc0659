' The Closed tab's header in MainWindow: its icon and name, and a dot while closed chats wait for their wrap-up.
Public Class TabClosedControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
