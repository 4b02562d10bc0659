Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports WhosOnClientCore

''' <summary>
''' Picks the style for each group header in a grouped list. Groups whose first item is a
''' clsChattingVisitorsListView get StatusTemplate, and all other groups get SkillTemplate.
''' </summary>
Public Class ChatContainerStyleSelector
    Inherits StyleSelector

#Region " Properties "

    Public Property StatusTemplate As Style
    Public Property SkillTemplate As Style

#End Region

#Region " Methods "

    Public Overrides Function SelectStyle(ByVal item As Object, ByVal container As DependencyObject) As Style
        Dim groupItem As GroupItem = DirectCast(container, GroupItem)

        ' DirectCast fails on any container that is not a GroupItem, so this check only filters
        ' out a Nothing container.
        If groupItem IsNot Nothing Then

            Dim group As CollectionViewGroup = DirectCast(groupItem.DataContext, CollectionViewGroup)

            If group Is Nothing Then Return MyBase.SelectStyle(item, container)

            ' Only the first item decides the style, so each group must hold at least one item.
            If TypeOf (group.Items(0)) Is clsChattingVisitorsListView Then Return Me.StatusTemplate

            Return Me.SkillTemplate

        End If

        Return MyBase.SelectStyle(item, container)

    End Function

#End Region

End Class
