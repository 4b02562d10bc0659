' Markup extension for MissedChatsControl.xaml's grid: {local:CultureConverter} turns a CultureInfo into the element's Language.
Imports System.Globalization
Imports System.Windows.Markup

''' <summary>
''' Used in markup-extension syntax, so it is a MarkupExtension that hands back itself as the
''' binding's IValueConverter.
''' </summary>
Public Class CultureConverter
    Inherits MarkupExtension
    Implements IValueConverter

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return Me
    End Function

    ''' <summary>Anything but a CultureInfo leaves the Language unset.</summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim ThisCulture As CultureInfo = TryCast(value, CultureInfo)
        If ThisCulture Is Nothing Then Return DependencyProperty.UnsetValue
        Return XmlLanguage.GetLanguage(ThisCulture.IetfLanguageTag)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim ThisLanguage As XmlLanguage = TryCast(value, XmlLanguage)
        If ThisLanguage Is Nothing Then Return DependencyProperty.UnsetValue
        Return ThisLanguage.GetEquivalentCulture()
    End Function

End Class
