' Bindable row for a chat keyword list. Keyword holds the word and HasCanned marks whether a
' canned response is linked, which the view shows through the derived font weight in Bold.
Imports System.ComponentModel
Imports System.Windows

Public Class clsKeywordListView
    Implements INotifyPropertyChanged

    Private strKeyword As String = ""
    Private blnHasCanned As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handler exceptions are swallowed here, as in clsCannedResponseListView.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Public Property HasCanned() As Boolean
        Get
            Return blnHasCanned
        End Get
        Set(value As Boolean)
            ' Bold is computed from this flag, so the notification names Bold to make a bound font
            ' weight refresh. Nothing is raised when the value is unchanged.
            If value <> blnHasCanned Then
                blnHasCanned = value
                FirePropertyChanged("Bold")
            End If
        End Set
    End Property

    Public ReadOnly Property Bold() As FontWeight
        Get
            If blnHasCanned Then
                Return FontWeights.Medium
            Else
                Return FontWeights.Light
            End If
        End Get
    End Property

    Public Property Keyword() As String
        Get
            Return strKeyword
        End Get
        Set(value As String)
            If value <> strKeyword Then
                strKeyword = value
                FirePropertyChanged("Keyword")
            End If
        End Set
    End Property
End Class
