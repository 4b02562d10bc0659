' XAML markup value that yields a Double (<cc:NumeroDecimal>400</cc:NumeroDecimal>), for Double properties set as elements.
Imports System.Windows.Markup

' MarkupExtension and ContentPropertyAttribute live in System.Xaml, not in WPF, so the core stays free of WPF.
<ContentProperty("Value")>
<MarkupExtensionReturnType(GetType(Double))>
Public Class NumeroDecimal
    Inherits MarkupExtension

    Public Property Value As Double

    Public Sub New()
    End Sub

    Public Sub New(ByVal Value As Double)
        Me.Value = Value
    End Sub

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return Value
    End Function
End Class
