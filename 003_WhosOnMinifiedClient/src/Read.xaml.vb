Imports System.Windows.Media

''' <summary>
''' Gray until read, then the theme's title background brush colours the check mark.
''' </summary>
Public Class Read
    Public Sub SetAsRead(BeenRead As Boolean)
        Dim c As New System.Windows.Media.SolidColorBrush(Colors.LightGray)
        If BeenRead Then c = Globals.MyTheme.TitleBackgroundBrush
        Me.Check.Foreground = c
    End Sub

End Class
