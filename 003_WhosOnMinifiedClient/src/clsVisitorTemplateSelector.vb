' Chooses the visitor layout: a clsVisitorListView item gets the list DataTemplate when its
' ListView flag is set, otherwise the card DataTemplate, looked up through the container element.
Imports System.Windows
Imports System.Windows.Controls

Public Class clsVisitorTemplateSelector
    Inherits DataTemplateSelector

    Public Sub New()

    End Sub

    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        Try
            Dim element As FrameworkElement = TryCast(container, FrameworkElement)

            If element IsNot Nothing AndAlso item IsNot Nothing AndAlso TypeOf item Is clsVisitorListView Then
                If CType(item, clsVisitorListView).ListView = True Then
                    Return TryCast(element.FindResource("DataTemplateVisitorsList"), DataTemplate)
                Else
                    Return TryCast(element.FindResource("DataTemplateVisitorsCard"), DataTemplate)
                End If
            End If

            ' Any other item type, a null item or a non-FrameworkElement container returns
            ' Nothing, as does a missing resource key once the exception is caught.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
