' The operator's sites keyed by SiteKey (clsServer.Sites), one clsSite per key.
Public Class dctSites
    Public Property Dictionary As New Dictionary(Of String, clsSite)

    ''' <summary>The site with this key; Nothing when absent.</summary>
    Default Public ReadOnly Property Item(SiteKey As String) As clsSite
        Get
            Return Dictionary.ValueOrNothing(SiteKey)
        End Get
    End Property

    ''' <summary>True when some site's pages do not carry the tracking code yet.</summary>
    Public ReadOnly Property AnySitesWithoutTrackingCode As Boolean
        Get
            Return FirstSiteWithoutTrackingCode IsNot Nothing
        End Get
    End Property

    ''' <summary>The first site (in list order) whose pages do not carry the tracking code; Nothing when all do.</summary>
    Public ReadOnly Property FirstSiteWithoutTrackingCode As clsSite
        Get
            Return Dictionary.Values.FirstOrDefault(Function(S) Not S.HasCodeEmbedded)
        End Get
    End Property

    ''' <summary>All site keys joined with ",", in list order.</summary>
    Public ReadOnly Property SiteKeysCommaSeparated As String
        Get
            Return String.Join(",", Dictionary.Keys)
        End Get
    End Property
End Class
