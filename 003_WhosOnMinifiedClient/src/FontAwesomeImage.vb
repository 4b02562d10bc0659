' A Font Awesome glyph by name, for VisitListControl.xaml's export button (local:FontAwesomeImage).
''' <summary>
''' A TextBlock that draws the glyph named by Icon in the icon font App.xaml keys as FontAwesome
''' (the FontAwesome.WPF stand-in's 4.7 font). A name ending in "Green" draws in green, the
''' others in ForegroundBrush; disabled, the glyph is faded.
''' </summary>
Public Class FontAwesomeImage
    Inherits TextBlock

    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(String), GetType(FontAwesomeImage), New PropertyMetadata("", AddressOf OnLookChanged))
    Public Shared ReadOnly ForegroundBrushProperty As DependencyProperty = DependencyProperty.Register("ForegroundBrush", GetType(Brush), GetType(FontAwesomeImage), New PropertyMetadata(Nothing, AddressOf OnLookChanged))

    Public Sub New()
        SetResourceReference(FontFamilyProperty, "FontAwesome")
        AddHandler IsEnabledChanged, Sub() ShowIcon()
    End Sub

    Public Property Icon As String
        Get
            Return CStr(GetValue(IconProperty))
        End Get
        Set(value As String)
            SetValue(IconProperty, value)
        End Set
    End Property

    Public Property ForegroundBrush As Brush
        Get
            Return CType(GetValue(ForegroundBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(ForegroundBrushProperty, value)
        End Set
    End Property

    Private Shared Sub OnLookChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, FontAwesomeImage).ShowIcon()
    End Sub

    Private Sub ShowIcon()
        Dim Name As String = If(Icon, "")
        Dim Green As Boolean = Name.EndsWith("Green")
        If Green Then Name = Name.Substring(0, Name.Length - "Green".Length)
        ' Font Awesome 4.7 code points of the names the screens use.
        Select Case Name
            Case "FileExcel" : Text = ChrW(&HF1C3)
            Case Else : Text = ""
        End Select
        If Green Then
            Foreground = Brushes.Green
        ElseIf ForegroundBrush IsNot Nothing Then
            Foreground = ForegroundBrush
        End If
        Opacity = If(IsEnabled, 1.0, 0.4)
    End Sub

End Class
