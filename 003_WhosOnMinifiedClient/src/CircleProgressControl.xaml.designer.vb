Partial Public Class CircleProgressControl

    Friend WithEvents txtPercent As Global.System.Windows.Controls.TextBlock

    Friend WithEvents pathRoot As Global.System.Windows.Shapes.Path

    Friend WithEvents pathFigure As Global.System.Windows.Media.PathFigure

    Friend WithEvents arcSegment As Global.System.Windows.Media.ArcSegment
End Class
