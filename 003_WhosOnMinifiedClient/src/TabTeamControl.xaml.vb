' The Team tab's header in MainWindow: its icon and name, and a dot while a colleague waits for me.
Public Class TabTeamControl
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
