' Chooses how a clsPreviousChatListView item is drawn in chat search results: its ListView flag
' picks either the list-row or the card DataTemplate, found by resource key from the container
' element.
Imports System.Windows
Imports System.Windows.Controls

Public Class clsChatSearchTemplateSelector
    Inherits DataTemplateSelector

    Public Sub New()

    End Sub

    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        Try
            Dim element As FrameworkElement = TryCast(container, FrameworkElement)

            If element IsNot Nothing AndAlso item IsNot Nothing AndAlso TypeOf item Is clsPreviousChatListView Then
                If CType(item, clsPreviousChatListView).ListView = True Then
                    Return TryCast(element.FindResource("DataTemplateChatSearchList"), DataTemplate)
                Else
                    Return TryCast(element.FindResource("DataTemplateChatSearchCard"), DataTemplate)
                End If
            End If

            ' A null item, any other item type, or a container that is not a FrameworkElement gets
            ' no template; FindResource throws when a key is missing, and that also ends in
            ' Nothing.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
