' Fills the observable list with one clsNewsListView per feed article, copying each field across.
' Existing items are kept, so each call appends after them.
Imports System.Collections.ObjectModel

Public Class colNewsListView
    Inherits ObservableCollection(Of clsNewsListView)


    Public Sub Update(pListOfNews As WhosOnClientCore.clsNewsFeed)
        Try
            ' A missing feed leaves the list unchanged.
            If pListOfNews Is Nothing Then Return
            For Each NewsItem As WhosOnClientCore.clsNewsArticle In pListOfNews.Articles
                Dim objNewsNow As New clsNewsListView
                objNewsNow.AuthorName = NewsItem.AuthorName
                objNewsNow.Email = NewsItem.AuthorEmail
                objNewsNow.Title = NewsItem.TitleText
                objNewsNow.Category = NewsItem.Category
                objNewsNow.Summary = NewsItem.Summary
                objNewsNow.URL = NewsItem.URL
                objNewsNow.ID = NewsItem.ID
                objNewsNow.IsRead = NewsItem.IsRead
                objNewsNow.PublishedDate = NewsItem.PublishedDate
                objNewsNow.GravitarURL = NewsItem.AuthorGravatarURL
                Me.Add(objNewsNow)
            Next
        Catch ex As Exception
            ' Failures are reported under this method's name; items added before the failure stay
            ' in the list.
            SystemError("colNewsListView.Update", "")
        End Try

    End Sub

End Class
