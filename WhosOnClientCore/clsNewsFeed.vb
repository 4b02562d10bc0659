' The news feed: its persisted XML text and the articles read from it.
Public Class clsNewsFeed
    ''' <summary>How long a fetched feed stays fresh.</summary>
    Public Shared ReadOnly RefreshAfter As TimeSpan = TimeSpan.FromHours(24)

    Private FeedXML As String = ""
    Private Checked As Date

    ''' <summary>
    ''' The feed as the server sends it and the client keeps it, written with clsXML: one &lt;Article&gt; per article holding
    ''' &lt;ID&gt;, &lt;Title&gt;, &lt;Summary&gt;, &lt;URL&gt;, &lt;Category&gt;, &lt;Published&gt; (yyyy-MM-dd HH:mm:ss),
    ''' &lt;AuthorName&gt;, &lt;AuthorEmail&gt;, &lt;AuthorGravatarURL&gt; and &lt;IsRead&gt; (-1 = read), optionally inside
    ''' &lt;NewsFeed&gt;. Setting it rebuilds Articles. An article counts as read when the feed says so or when it was
    ''' published before LastChecked (it was in the feed the operator saw then).
    ''' </summary>
    Public Property XML As String
        Get
            Return FeedXML
        End Get
        Set(value As String)
            FeedXML = If(value, "")
            Articles.Clear()
            For Each Rec In clsRecordText.Records(FeedXML, "Article")
                Articles.Add(New clsNewsArticle With {
                    .ID = clsRecordText.Field(Rec, "ID"),
                    .TitleText = clsRecordText.Field(Rec, "Title"),
                    .Summary = clsRecordText.Field(Rec, "Summary"),
                    .URL = clsRecordText.Field(Rec, "URL"),
                    .Category = clsRecordText.Field(Rec, "Category"),
                    .PublishedDate = clsRecordText.ParseDate(clsRecordText.Field(Rec, "Published")),
                    .AuthorName = clsRecordText.Field(Rec, "AuthorName"),
                    .AuthorEmail = clsRecordText.Field(Rec, "AuthorEmail"),
                    .AuthorGravatarURL = clsRecordText.Field(Rec, "AuthorGravatarURL"),
                    .FeedSaysRead = Val(clsRecordText.Field(Rec, "IsRead")) <> 0})
            Next
            MarkRead()
        End Set
    End Property

    Public Property LastChecked As Date
        Get
            Return Checked
        End Get
        Set(value As Date)
            Checked = value
            MarkRead()
        End Set
    End Property

    Public Property Articles As New List(Of clsNewsArticle)

    ''' <summary>True when there is no feed yet or the last check is older than RefreshAfter (or in the future).</summary>
    Public ReadOnly Property NeedsRefresh As Boolean
        Get
            Dim Age = Now.Subtract(LastChecked)
            Return FeedXML.Length = 0 OrElse Age >= RefreshAfter OrElse Age < TimeSpan.Zero
        End Get
    End Property

    Public ReadOnly Property HasUnRead As Boolean
        Get
            Return Articles.Any(Function(A) Not A.IsRead)
        End Get
    End Property

    Private Sub MarkRead()
        For Each A In Articles
            A.IsRead = A.FeedSaysRead OrElse (Checked <> Date.MinValue AndAlso A.PublishedDate <= Checked)
        Next
    End Sub
End Class
