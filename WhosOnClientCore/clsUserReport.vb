' A report the operator may run, with its chart settings, execution parameters and cached results per site.
Public Class clsUserReport
    ''' <summary>The chart kinds, named as in ChartTypeName.</summary>
    Public Enum ChartTypes
        Line
        Bar
        BarVertical
        Area
        Pie
    End Enum

    Public Property ID As Integer
    Public Property Key As String = ""
    ''' <summary>Tree path of the report, levels separated by "\".</summary>
    Public Property GroupName As String = ""
    Public Property Name As String = ""
    ''' <summary>True for a table report, False for a chart.</summary>
    Public Property Report As Boolean
    ''' <summary>"Line", "Bar", "BarVertical", "Area" or "Pie".</summary>
    Public Property ChartTypeName As String = ""
    Public Property ChartLabelColumnName As String = ""
    Public Property ChartLabelIsDate As Boolean
    Public Property AllowFromToDate As Boolean
    Public Property HasForDate As Boolean
    Public Property HasAlertsSelector As Boolean
    Public Property ExportFileName As String = ""
    ''' <summary>The report the server marks as the one to show first.</summary>
    Public Property IsDefault As Boolean
    ''' <summary>Comma-separated site keys the report may run for; "" = every site.</summary>
    Public Property SiteKeys As String = ""
    Public Property ExecuteSiteKey As String = ""
    Public Property ExecuteFromDate As Date
    Public Property ExecuteToDate As Date
    Public Property ExecuteAlertNo As Integer
    Public Property RequestingData As Boolean
    Public Property CurrentResults As clsUserReportResultSet
    ''' <summary>The latest results per site key, kept by the server side when they arrive.</summary>
    Public Property Results As New Dictionary(Of String, clsUserReportResultSet)

    ''' <summary>From ChartTypeName, so the two never disagree on Pie (the client tests both); unknown names chart as lines.</summary>
    Public ReadOnly Property ChartType As ChartTypes
        Get
            Dim T As ChartTypes
            If [Enum].TryParse(ChartTypeName, True, T) Then Return T
            Return ChartTypes.Line
        End Get
    End Property

    Public Function HasAccessToSitekey(SiteKey As String) As Boolean
        Return SiteKeys.Trim.Length = 0 OrElse clsPreviousChat.SplitNames(SiteKeys).Contains(SiteKey.Trim)
    End Function

    ''' <summary>The cached results for the site, Nothing before any arrived.</summary>
    Public Function ResultsForSiteKey(SiteKey As String) As clsUserReportResultSet
        Return Results.ValueOrNothing(SiteKey)
    End Function
End Class
