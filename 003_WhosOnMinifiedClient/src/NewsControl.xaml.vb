' The news pane: the articles of WhosOn.NewsFeed; a click opens an article in the browser and marks it read.
Imports System.ComponentModel
Imports WhosOnClientCore

Public Class NewsControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public WhosOn As clsServer
    Private News As colNewsListView

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
    End Sub

    ''' <summary>
    ''' colNewsListView.Update only adds, so each update starts from a new list.
    ''' </summary>
    Public Sub Update()
        Try
            If WhosOn Is Nothing Then Exit Sub
            News = New colNewsListView
            News.Update(WhosOn.NewsFeed)
            ListNews.ItemsSource = News
            FirePropertyChanged("ListTitle")
        Catch
            SystemError("NewsControl.Update")
        End Try
    End Sub

    Public ReadOnly Property ListTitle As String
        Get
            Return DefaultTextStrings.DraveRixNews
        End Get
    End Property

    Public Sub FirePropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    Private Sub ListNews_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListNews.SelectionChanged
        Try
            Dim Item As clsNewsListView = TryCast(ListNews.SelectedItem, clsNewsListView)
            If Item Is Nothing Then Exit Sub
            Item.MarkAsRead()
            ' The feed's own article too, so the feed's HasUnRead counts it as read.
            Dim Article As clsNewsArticle = WhosOn.NewsFeed.Articles.Find(Function(A) A.ID = Item.ID)
            If Article IsNot Nothing Then Article.IsRead = True
            If Item.URL.Length > 0 Then Process.Start(Item.URL)
            ' Cleared, so the same article opens again on the next click.
            ListNews.SelectedItem = Nothing
        Catch
            SystemError("NewsControl.ListNews_SelectionChanged")
        End Try
    End Sub
End Class
