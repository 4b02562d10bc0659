' One node of the skill tree that colSkillsTreeView builds from the server's skills.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Bindable tree node. colSkillsTreeView refreshes Name and Desc of existing nodes on later
''' updates, so those raise a change notice; IsExpanded is meant for a two-way binding.
''' </summary>
Public Class clsSkillTreeView
    Implements INotifyPropertyChanged

    Private strName As String = ""
    Private strDesc As String = ""
    Private blnIsExpanded As Boolean
    Private blnIsVisible As Boolean = True

    ''' <summary>The skill's ID; "0" for the synthetic root.</summary>
    Public Property ID As String = ""
    ''' <summary>The node this one hangs under; Nothing for the root.</summary>
    Public Property Parent As clsSkillTreeView
    Public ReadOnly Property Children As New ObservableCollection(Of clsSkillTreeView)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>The skill's name with its counts.</summary>
    Public Property Name As String
        Get
            Return strName
        End Get
        Set(value As String)
            If value <> strName Then
                strName = value
                FirePropertyChanged("Name")
            End If
        End Set
    End Property

    ''' <summary>The longer text with counts, for the tool tip.</summary>
    Public Property Desc As String
        Get
            Return strDesc
        End Get
        Set(value As String)
            If value <> strDesc Then
                strDesc = value
                FirePropertyChanged("Desc")
            End If
        End Set
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return blnIsExpanded
        End Get
        Set(value As Boolean)
            If value <> blnIsExpanded Then
                blnIsExpanded = value
                FirePropertyChanged("IsExpanded")
            End If
        End Set
    End Property

    ''' <summary>False when the node does not match the search text.</summary>
    Public Property IsVisible As Boolean
        Get
            Return blnIsVisible
        End Get
        Set(value As Boolean)
            If value <> blnIsVisible Then
                blnIsVisible = value
                FirePropertyChanged("IsVisible")
            End If
        End Set
    End Property

End Class
