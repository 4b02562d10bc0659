' Draws a ring gauge whose arc length follows a percentage, with a heading, footers and an
' optional indicator glyph, all as properties that the control's own XAML binds to. Setting
' Percentage splits the value into a magnitude and a sign flag, clamps it, and turns it into
' Angle. It then calls RenderArc to rebuild the arc geometry and raises change notices for the
' derived text, colour and fill properties. ShowingSentiment switches the derived percentage
' properties from numeric text to one of three symbol-font glyphs. Brushes and fonts all come from
' Globals.MyTheme.
Imports System.ComponentModel, System.Globalization, System.Text, System.Windows.Controls, System.Windows.Media.Imaging, System.Xml
Public Class CircleProgressControl : Implements INotifyPropertyChanged

    ''' <summary>
    ''' With these defaults the ring's box is 74 units square: the 30 radius doubled plus this 14
    ''' stroke, as computed in RenderArc.
    ''' </summary>
    Private dblStrokeThickness As Double = 14
    ''' <summary>
    ''' Sweep of the arc in degrees, derived from Percentage and capped at 360.
    ''' </summary>
    Private dblAngle As Double
    Private dblRadius As Double = 30
    Private intPercentage As Integer
    Private strHeading As String = ""
    Private strFooter As String = ""
    Private strSubFooter As String = ""
    Private strIndicator As String = ""
    ''' <summary>
    ''' Percentage is stored only as a magnitude, and the sign lives only in this flag.
    ''' </summary>
    Private blnPercentIsNegative As Boolean
    Private blnIndicatorShow As Boolean
    ''' <summary>
    ''' Set by IndicatorShow and read by IndicatorColor; hiding the indicator leaves it as it was.
    ''' </summary>
    Private blnIndicatorDown As Boolean
    Private blnSentiment As Boolean
    Public Sub New()
        InitializeComponent()
        ' XAML bindings resolve against this control, so names passed to FirePropertyChanged must
        ' match property names exactly.
        DataContext = Me
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property Heading As String
        Get
            Return strHeading
        End Get
        Set(value As String)
            If strHeading <> value Then
                strHeading = value
                FirePropertyChanged("Heading")
            End If
        End Set
    End Property
    Public Property Footer As String
        Get
            Return strFooter
        End Get
        Set(value As String)
            If strFooter <> value Then
                strFooter = value
                FirePropertyChanged("Footer")
            End If
        End Set
    End Property
    Public Property SubFooter As String
        Get
            Return strSubFooter
        End Get
        Set(value As String)
            If strSubFooter <> value Then
                strSubFooter = value
                FirePropertyChanged("SubFooter")
            End If
        End Set
    End Property
    Public Property ShowingSentiment As Boolean
        Get
            Return blnSentiment
        End Get
        Set(value As Boolean)
            ' Raises notices for the six derived properties that read this flag, but not for
            ' ShowingSentiment itself.
            blnSentiment = value
            FirePropertyChanged("PercentageFont")
            FirePropertyChanged("PercentageText")
            FirePropertyChanged("PercentageFontSize")
            FirePropertyChanged("PercentageForeground")
            FirePropertyChanged("PercentageMargin")
            FirePropertyChanged("FooterFont")
        End Set
    End Property
    Public Property Percentage As Integer
        Get
            Return intPercentage
        End Get
        Set(value As Integer)
            ' The comparison runs before the sign is removed, and the stored sign flag is compared
            ' as well, so -30 and 30 count as different inputs.
            If value <> intPercentage OrElse blnPercentIsNegative <> (value < 0) Then
                If value < 0 Then
                    blnPercentIsNegative = True
                    value = -value
                Else
                    blnPercentIsNegative = False
                End If
                ' Clamping happens after the sign is removed, so both 1200 and -1200 store 999.
                If value > 999 Then value = 999
                intPercentage = value
                ' This is floating-point division: 25 gives 90 degrees and 150 gives 540, which
                ' the next line caps at 360, so any value of 100 or more draws a full ring.
                Angle = (intPercentage * 360) / 100
                If Angle > 360 Then Angle = 360
                ' Only this setter redraws. Changing Radius, Angle or StrokeThickness alone leaves
                ' the geometry as it is until the next Percentage change.
                RenderArc()
                FirePropertyChanged("PercentageText")
                FirePropertyChanged("PercentageForeground")
                FirePropertyChanged("InnerFill")
                FirePropertyChanged("SegmentColor")
            End If
        End Set
    End Property
    Public ReadOnly Property PercentageFont As Windows.Media.FontFamily
        Get
            If Not blnSentiment Then
                Return Globals.MyTheme.TextFontFamily
            Else
                Return Globals.MyTheme.SymbolFontFamilyLight
            End If
        End Get
    End Property
    Public ReadOnly Property FooterFont As Windows.Media.FontFamily
        Get
            If Not blnSentiment Then
                Return Globals.MyTheme.TextFontFamily
            Else
                Return Globals.MyTheme.SymbolFontFamilyLight
            End If
        End Get
    End Property
    Public ReadOnly Property PercentageFontSize As Integer
        Get
            If Not blnSentiment Then
                Return 19
            Else
                Return 36
            End If
        End Get
    End Property
    Public ReadOnly Property PercentageMargin As Windows.Thickness
        Get
            If Not blnSentiment Then
                Return New Windows.Thickness(0)
            Else
                ' Shifts the glyph up 4 units in sentiment mode only.
                Return New Windows.Thickness(0, -4, 0, 0)
            End If
        End Get
    End Property
    Public Property Indicator As String
        Get
            Return strIndicator
        End Get
        Set(value As String)
            If value <> strIndicator Then
                strIndicator = value
                FirePropertyChanged("Indicator")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Down is an index argument that only the setter uses; the getter ignores it and returns the
    ''' shown flag.
    ''' </summary>
    Public Property IndicatorShow(Optional ByVal Down As Boolean = False) As Boolean
        Get
            Return blnIndicatorShow
        End Get
        Set(value As Boolean)
            blnIndicatorShow = value
            If blnIndicatorShow Then
                If Down Then
                    ' The Down argument picks one of two symbol-font code points, and hiding
                    ' clears the text to empty.
                    Indicator = ChrW(Convert.ToInt32("f358", 16))
                    blnIndicatorDown = True
                Else
                    Indicator = ChrW(Convert.ToInt32("f35b", 16))
                    blnIndicatorDown = False
                End If
            Else
                Indicator = ""
            End If
            FirePropertyChanged("Indicator")
            FirePropertyChanged("IndicatorColor")
        End Set
    End Property
    ''' <summary>
    ''' The name SiteControl uses: shows the indicator, pointing down when True.
    ''' </summary>
    Public WriteOnly Property IsDown As Boolean
        Set(value As Boolean)
            ' The value goes in as the Down argument, so False still shows the indicator, just not
            ' pointing down.
            IndicatorShow(value) = True
        End Set
    End Property
    Public ReadOnly Property IndicatorColor As SolidColorBrush
        Get
            If blnIndicatorDown Then Return Globals.MyTheme.RedBrush
            Return Globals.MyTheme.GreenBrush
        End Get
    End Property
    Public ReadOnly Property PercentageText As String
        Get
            If Not blnSentiment Then
                ' Percentage is the magnitude, so the minus comes from the sign flag: -30 prints
                ' as -30%.
                Return IIf(blnPercentIsNegative, "-", "").ToString + Percentage.ToString + "%"
            Else
                ' Uses the magnitude, so the sign is ignored. 0, 41 to 59 and anything above 100
                ' fall to the third glyph.
                Select Case intPercentage
                    Case 60 To 100
                        Return ChrW(Convert.ToInt32("f118", 16))
                    Case 1 To 40
                        Return ChrW(Convert.ToInt32("f119", 16))
                    Case Else
                        Return ChrW(Convert.ToInt32("f11a", 16))
                End Select
            End If

        End Get
    End Property
    Public ReadOnly Property PercentageForeground As SolidColorBrush
        Get
            If Not blnSentiment Then
                ' Black is used only for a value above zero that is not negative; both 0 and
                ' negatives show red.
                If intPercentage > 0 AndAlso Not blnPercentIsNegative Then Return Globals.MyTheme.BlackBrush Else Return Globals.MyTheme.RedBrush
            Else
                ' Zero and values over 50 get the lighter colour, and 1 to 50 get the
                ' negative-sentiment brush.
                If intPercentage = 0 Or intPercentage > 50 Then
                    Return Globals.MyTheme.TextColorLighter
                Else
                    Return Globals.MyTheme.SentimentNegative
                End If
            End If
        End Get
    End Property
    Public ReadOnly Property SegmentColor As SolidColorBrush
        Get
            ' The sign is checked first, so -150 is red rather than gray.
            If blnPercentIsNegative Then
                Return Globals.MyTheme.RedBrush
            ElseIf intPercentage > 100 Then
                Return Globals.MyTheme.TextColorGray
            Else
                Return Globals.MyTheme.ChatTabHover
            End If
        End Get
    End Property

    Public Property StrokeThickness As Double
        Get
            Return dblStrokeThickness
        End Get
        Set(value As Double)
            dblStrokeThickness = value
            FirePropertyChanged("StrokeThickness")
        End Set
    End Property

    Public Property Angle As Double
        Get
            Return dblAngle
        End Get
        Set(value As Double)
            dblAngle = value
        End Set
    End Property

    Public Property Radius As Double
        Get
            Return dblRadius
        End Get
        Set(value As Double)
            dblRadius = value
        End Set
    End Property

    Public ReadOnly Property InnerRadius As Double
        Get
            ' Returns the diameter, which is 60 for the default radius.
            Return dblRadius * 2
        End Get
    End Property
    Public ReadOnly Property InnerFill As SolidColorBrush
        Get
            If intPercentage = 0 Then Return Globals.MyTheme.WhiteSmokeBrush
            Return Globals.MyTheme.WhiteBrush
        End Get
    End Property
    Public Sub RenderArc()
        ' Any exception leaves the arc as it was last drawn.
        Try
            ' The circle is centred at (Radius, Radius), so the arc starts at the top middle of
            ' its box.
            Dim startPoint As New Point(Radius, 0)
            Dim endPoint As Point = ComputeCartesianCoordinate(Angle, Radius)

            ' ComputeCartesianCoordinate gives a point relative to the centre, and adding Radius
            ' moves it into box coordinates. With Radius 30 and Angle 90 the end point becomes
            ' (60, 30), the right edge.
            endPoint.X += Radius
            endPoint.Y += Radius

            ' The box is one stroke wider than the diameter, 30 * 2 + 14 = 74 by default, and the
            ' margin offsets it down and right by the stroke thickness.
            pathRoot.Width = Radius * 2 + StrokeThickness
            pathRoot.Height = Radius * 2 + StrokeThickness
            pathRoot.Margin = New Windows.Thickness(StrokeThickness, StrokeThickness, 0, 0)


            ' Past 180 degrees the end point must be reached the long way round; at exactly 180
            ' both arcs have the same length.
            Dim largeArc As Boolean = Angle > 180.0
            Dim size As New Size(Radius, Radius)


            pathFigure.StartPoint = startPoint

            ' At 0 and 360 degrees the end point lands on the start, and WPF draws nothing for an
            ' arc whose ends coincide, so X is nudged by 0.01. At 360 the large-arc flag then
            ' gives an almost full ring, and at 0 a tiny sliver.
            If startPoint.X = Math.Round(endPoint.X) AndAlso startPoint.Y = Math.Round(endPoint.Y) Then
                endPoint.X -= 0.01
            End If

            arcSegment.Point = endPoint
            arcSegment.Size = size
            arcSegment.IsLargeArc = largeArc

        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Subtracting 90 degrees puts zero at the top. Because screen Y grows downward, larger angles
    ''' move clockwise: 90 gives (radius, 0) and 180 gives (0, radius).
    ''' </summary>
    Private Function ComputeCartesianCoordinate(angle As Double, radius As Double) As Point
        On Error Resume Next


        ' convert to radians
        Dim angleInRadians As Double = (Math.PI / 180) * (angle - (90))

        Dim x As Double = (radius * Math.Cos(angleInRadians))
        Dim y As Double = (radius * Math.Sin(angleInRadians))

        Return New Point(x, y)

    End Function
    ''' <summary>
    ''' Exceptions thrown by handlers are swallowed, so a failing listener cannot stop a setter
    ''' partway through its chain of notices.
    ''' </summary>
    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

End Class
