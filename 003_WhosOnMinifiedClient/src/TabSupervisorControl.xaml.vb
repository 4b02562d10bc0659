' The Supervisor tab's header in MainWindow: its icon and name.
Public Class TabSupervisorControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
