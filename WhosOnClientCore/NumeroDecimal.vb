' XAML markup value that yields a Double (<cc:NumeroDecimal>400</cc:NumeroDecimal>), for Double properties set as elements.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Markup

' MarkupExtension and ContentPropertyAttribute live in System.Xaml, not in WPF, so the core stays free of WPF.
<ContentProperty("Value")>
<MarkupExtensionReturnType(GetType(Double))>
<TypeConverter(GetType(NumeroDecimalConverter))>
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

' The WPF markup compiler takes element text as initialization text, which needs a converter from String.
Public Class NumeroDecimalConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then Return New NumeroDecimal(Double.Parse(CStr(value), CultureInfo.InvariantCulture))
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class
