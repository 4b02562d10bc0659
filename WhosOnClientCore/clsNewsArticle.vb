' One article of the news feed.
Public Class clsNewsArticle
    Public Property ID As String = ""
    Public Property TitleText As String = ""
    Public Property Summary As String = ""
    Public Property URL As String = ""
    Public Property Category As String = ""
    Public Property PublishedDate As Date
    Public Property AuthorName As String = ""
    Public Property AuthorEmail As String = ""
    Public Property AuthorGravatarURL As String = ""
    Public Property IsRead As Boolean
    ''' <summary>The read flag the feed text carries; IsRead also counts articles older than the last check.</summary>
    Friend Property FeedSaysRead As Boolean
End Class
