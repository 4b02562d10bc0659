' The site list of the Sites tab; a click opens the site pane through ApplicationMainWindow.SiteClicked.
Imports System.ComponentModel
Imports WhosOnClientCore

''' <summary>
''' The rows are the server's clsSite objects themselves. They raise no change notification, so
''' Update and UpdateSite redraw the list.
''' </summary>
Public Class SitesControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public WhosOn As clsServer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
    End Sub

    ''' <summary>
    ''' Takes the sites afresh, so added and removed sites show, and keeps the selected site marked.
    ''' </summary>
    Public Sub Update()
        Try
            If WhosOn Is Nothing Then Exit Sub
            ListSites.ItemsSource = WhosOn.Sites.Dictionary.Values.ToList
            ListSites.SelectedItem = SelectedSite
            FirePropertyChanged("ListTitle")
        Catch
            SystemError("SitesControl.Update")
        End Try
    End Sub

    Public Sub UpdateSite(ByVal ThisSite As clsSite)
        Try
            ' A site the server has just added is not in the list taken by Update.
            If ListSites.ItemsSource Is Nothing OrElse Not ListSites.Items.Contains(ThisSite) Then
                Update()
            Else
                ListSites.Items.Refresh()
            End If
        Catch
            SystemError("SitesControl.UpdateSite")
        End Try
    End Sub

    Public ReadOnly Property ListTitle As String
        Get
            If WhosOn Is Nothing Then Return DefaultTextStrings.MonitoredSites
            Return DefaultTextStrings.MonitoredSites & ": " & WhosOn.Sites.Dictionary.Count.ToString
        End Get
    End Property
    Public ReadOnly Property ListViewWidth As Integer
        Get
            Return ListViewDefaultWidth
        End Get
    End Property

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The preview handler also catches a click on the site already selected, so the site pane
    ''' opens again after it was closed. Tag holds the SiteKey.
    ''' </summary>
    Private Sub ListSites_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ListSites.PreviewMouseLeftButtonDown
        Try
            Dim ClickedItem As ListBoxItem = TryCast(ItemsControl.ContainerFromElement(ListSites, TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)
            If ClickedItem IsNot Nothing AndAlso ClickedItem.Tag IsNot Nothing Then
                ApplicationMainWindow.SiteClicked(ClickedItem.Tag.ToString)
            End If
        Catch
            SystemError("SitesControl.ListSites_PreviewMouseLeftButtonDown")
        End Try
    End Sub
End Class
