' The Files tab's header in MainWindow: its icon and name.
Public Class TabFilesControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
