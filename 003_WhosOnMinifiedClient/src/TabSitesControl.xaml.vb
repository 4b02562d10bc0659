' The Sites tab's header in MainWindow: its icon and name.
Public Class TabSitesControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
