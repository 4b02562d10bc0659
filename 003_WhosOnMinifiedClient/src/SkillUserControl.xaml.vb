' Exposes the selected skill as a read-only Skill property that reads SelectedSkill on every get,
' while OnPropertyChanged raises PropertyChanged for a given property name.
Imports System.ComponentModel
Imports WhosOnClientCore
Public Class SkillUserControl : Implements INotifyPropertyChanged
    Public Sub New()
        InitializeComponent()
    End Sub
    Public ReadOnly Property Skill As clsSkill
        Get
            Return SelectedSkill
        End Get
    End Property
    Private Sub OnPropertyChanged(Prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Prop))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
