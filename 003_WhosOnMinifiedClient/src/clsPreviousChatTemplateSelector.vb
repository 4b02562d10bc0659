' Chooses the layout of each clsPreviousChatListView item in the previous-chats display, using its
' ListView flag to look up the list or card DataTemplate in the container's resources.
Imports System.Windows
Imports System.Windows.Controls

Public Class clsPreviousChatTemplateSelector
    Inherits DataTemplateSelector

    Public Sub New()

    End Sub

    Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As System.Windows.DataTemplate
        Try
            Dim element As FrameworkElement = TryCast(container, FrameworkElement)

            If element IsNot Nothing AndAlso item IsNot Nothing AndAlso TypeOf item Is clsPreviousChatListView Then
                If CType(item, clsPreviousChatListView).ListView = True Then
                    Return TryCast(element.FindResource("DataTemplatePreviousChatsList"), DataTemplate)
                Else
                    Return TryCast(element.FindResource("DataTemplatePreviousChatsCard"), DataTemplate)
                End If
            End If

            ' Unmatched items get Nothing, so the control falls back to its default rendering; a
            ' resource key that FindResource cannot find is caught below and likewise yields
            ' Nothing.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
