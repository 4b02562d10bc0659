' The Canned tab's header in MainWindow: its icon and name.
Public Class TabCannedResponsesControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
