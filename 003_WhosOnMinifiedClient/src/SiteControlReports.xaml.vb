' Shows one site's user reports in a WPF control: a tree of the reports the site can use, date,
' alert, period and weekend selectors, and the results as either a FlexGrid table or a LiveCharts
' chart with a summary grid, plus Excel export and printing. Fill rebuilds the tree and the alert
' list with WhileFilling set, then calls GetReportResults. That either reuses the cached result
' set through ShowReport or sends the Execute* parameters to WhosOn.GetReportResults. ShowReport
' leads to UpdateReport, which calls FillReport or FillChart. Because DataContext is Me, the
' visibility and title properties are bindings, and FirePropertyChanged("") makes all of them
' refresh.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Class SiteControlReports
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler _
      Implements INotifyPropertyChanged.PropertyChanged
    Public SiteView As SiteControl
    ''' <summary>
    ''' The site whose SiteKey decides which reports appear and which cached results apply, and
    ''' whose Alerts fill the alert combo. It must be set before Fill runs.
    ''' </summary>
    Public ThisSite As WhosOnClientCore.clsSite
    ''' <summary>
    ''' Supplies the report list (UserReports) and sends result requests. Fill dereferences it
    ''' straight away, so it must be set first.
    ''' </summary>
    Public WhosOn As WhosOnClientCore.clsServer

    ''' <summary>
    ''' The report now shown. It is kept across Fill calls, so returning to a site keeps the user's
    ''' choice. DefaultReport is used only while this is still Nothing.
    ''' </summary>
    Private SelectedReport As WhosOnClientCore.clsUserReport
    ''' <summary>
    ''' The result set being displayed. Every chart, report and error visibility property checks
    ''' this field first and collapses when it is Nothing.
    ''' </summary>
    Private SelectedResults As WhosOnClientCore.clsUserReportResultSet

    ''' <summary>
    ''' From and To bound a date range. CurrentForDate is the single date used by HasForDate
    ''' reports, and it is sent as the from date.
    ''' </summary>
    Private CurrentFromDate As Date
    Private CurrentToDate As Date
    ''' <summary>
    ''' Zero when the site has no alerts. FillAlertCombo resets it, and GetReportResults compares it
    ''' with the cached AlertNo.
    ''' </summary>
    Private CurrentAlertNo As Integer
    Private CurrentForDate As Date = Now.Date
    ''' <summary>
    ''' Mirrors the Include Weekends checkbox. CreateDateResultSet receives it when chart data is
    ''' grouped.
    ''' </summary>
    Private blnWeekends As Boolean = True
    Private intTotal As Integer
    ''' <summary>
    ''' Set by FillChart from the grouped items so the lowest and highest rows can be marked. They
    ''' are compared by reference.
    ''' </summary>
    Private MinItem As WhosOnClientCore.clsUserReportResultItem
    Private MaxItem As WhosOnClientCore.clsUserReportResultItem
    ''' <summary>
    ''' Index of cmboPeriod. CreateDateResultSet receives it as the grouping mode, so changing it
    ''' regroups the data without a server request.
    ''' </summary>
    Private intGroupBy As Integer
    ''' <summary>
    ''' True while the code itself sets pickers, the tree or combos. Each selection handler returns
    ''' at once while it is set, so programmatic changes neither re-request nor redraw.
    ''' </summary>
    Private WhileFilling As Boolean
    ''' <summary>
    ''' The alert whose name ReportTitle appends for reports that have an alert selector.
    ''' </summary>
    Private ThisAlert As WhosOnClientCore.clsAlertItem
    ''' <summary>
    ''' Localised captions loaded once in the constructor and reused by FillChart and the date
    ''' properties.
    ''' </summary>
    Private strLowest As String
    Private strHighest As String
    Private strTotal As String
    Private strAverage As String
    Private strDays As String
    Private strFrom As String
    Private strFor As String
    ''' <summary>
    ''' Number of data rows written by the last fill. FillReport divides its footer averages by it.
    ''' </summary>
    Private intRows As Integer
    Private Table As DataTable
    Public Sub New()
        InitializeComponent()
        ' Setting DataContext to Me lets the XAML bind directly to the properties below. The
        ' default range runs from the first of the current month to today, so on the 14th it is
        ' the 1st to the 14th.
        DataContext = Me
        CurrentFromDate = DateSerial(Now.Year, Now.Month, 1)
        CurrentToDate = Now.Date

        strTotal = TextString("lblReportsTotal", "Total", "", "", "")
        strAverage = TextString("lblReportsAverage", "Average", "", "", "")
        strLowest = TextString("lblReportsLowest", "Lowest", "", "", "")
        strHighest = TextString("lblReportsHighest", "Highest", "", "", "")
        strDays = TextString("lblDays", "Days", "", "", "")
        strFrom = TextString("lblReportsFrom", "From", "", "", "")
        strFor = TextString("lblReportsFor", "For", "", "", "")
    End Sub

#Region "Fill"

    ''' <summary>
    ''' Called when the user selects a site, or when the user selects the Reports Button.
    ''' </summary>
    Public Sub Fill()

        Try
            ' A report is auto-chosen only when none has been picked yet and the server lists at
            ' least one.
            If SelectedReport Is Nothing Then
                If WhosOn.UserReports.Count > 0 Then
                    SelectedReport = WhosOn.UserReports.DefaultReport
                End If
            End If

            If SelectedReport IsNot Nothing Then
                SelectedResults = SelectedReport.ResultsForSiteKey(ThisSite.SiteKey)
            End If

            ' The picker, checkbox and tree changes below all raise change events. With
            ' WhileFilling set, those handlers ignore them, including the SelectedItemChanged
            ' raised when FillTree reselects SelectedReport.
            WhileFilling = True
            ' HasForDate reports reuse the from picker as a single-date picker, so it shows
            ' CurrentForDate instead of the range start.
            If SelectedReport IsNot Nothing AndAlso SelectedReport.HasForDate Then
                txtFromDate.SelectedDate = CurrentForDate
            Else
                txtFromDate.SelectedDate = CurrentFromDate
            End If
            txtToDate.SelectedDate = CurrentToDate
            chkIncludeWeekends.IsChecked = blnWeekends
            FillTree()
            FillAlertCombo()
            WhileFilling = False

            ' Runs only after WhileFilling is cleared, so exactly one request or redraw follows a
            ' Fill.
            GetReportResults()

            FirePropertyChanged("")

        Catch
            SystemError("SiteControlReports.Fill", "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the alert combo from ThisSite.Alerts. Each item's Tag holds the AlertNo as a
    ''' string, and CmboAlert_SelectionChanged parses it back.
    ''' </summary>
    Private Sub FillAlertCombo()
        Try
            Dim NewItem As ComboBoxItem
            CurrentAlertNo = 0
            cmboAlert.Items.Clear()
            ThisAlert = Nothing
            For Each Item In ThisSite.Alerts
                NewItem = New ComboBoxItem
                NewItem.Content = Item.Name
                NewItem.Tag = Item.AlertNo.ToString
                cmboAlert.Items.Add(NewItem)
            Next
            ' Clearing Items leaves SelectedIndex at -1, so the first alert is chosen whenever the
            ' site has any. Alerts.Item(0) matches combo index 0 because the combo was filled in
            ' the same order. With no alerts, CurrentAlertNo stays 0 and ThisAlert stays Nothing.
            If cmboAlert.Items.Count > 0 And cmboAlert.SelectedIndex = -1 Then
                cmboAlert.SelectedIndex = 0
                ThisAlert = ThisSite.Alerts.Item(0)
                CurrentAlertNo = ThisAlert.AlertNo
            End If
        Catch
            SystemError("SiteControlReports.FillAlertCombo", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tree in two passes. The first creates group nodes from each accessible report's
    ''' backslash-separated GroupName and stores the deepest group tag in rep.Key. The second hangs
    ''' each report under that node. Group tags start with "G" and report tags are the numeric ID,
    ''' which is how the selection handler tells them apart.
    ''' </summary>
    Private Sub FillTree()
        Try
            Dim NewTree As TreeViewItem
            Dim Branch As TreeViewItem
            TreeCharts.Items.Clear()
            Dim Groups() As String
            Dim Existing As TreeViewItem
            Dim ParentTag As TreeViewItem
            Dim uid As String = ""
            For Each rep In WhosOn.UserReports.List
                If rep.HasAccessToSitekey(ThisSite.SiteKey) Then
                    ' For example, "Sales\Chat Volume" gives the segments "Sales" and "Chat
                    ' Volume", tagged "G0Sales" and "G1ChatVolume". An empty GroupName gives one
                    ' empty segment, which is skipped.
                    Groups = Split(rep.GroupName, "\")
                    uid = ""
                    For i = 0 To UBound(Groups)
                        ' Empty segments, as from a leading or doubled backslash, create no node.
                        If Groups(i).Length > 0 Then
                            If i = 0 Then
                                ParentTag = Nothing
                            Else
                                ' A tag encodes the depth plus the stripped name. Rebuilding the
                                ' previous segment's tag therefore finds the node made for it on
                                ' an earlier step, or on an earlier report.
                                uid = "G" & (i - 1) & NodeName(Groups(i - 1))
                                ParentTag = FindNode(TreeCharts.Items, uid)
                            End If
                            uid = "G" & i & NodeName(Groups(i))
                            ' A group node that already exists is reused, so reports sharing a
                            ' path share one branch.
                            Existing = FindNode(TreeCharts.Items, uid)
                            If Existing Is Nothing Then
                                NewTree = New TreeViewItem
                                NewTree.Header = Groups(i)
                                NewTree.Tag = uid
                                If ParentTag IsNot Nothing Then
                                    ParentTag.Items.Add(NewTree)
                                Else
                                    TreeCharts.Items.Add(NewTree)
                                End If
                            End If
                        End If
                    Next
                    ' uid is reset for each report but not between segments, so Key ends up as the uid
                    ' of the deepest non-empty group segment, or "" for a report with no group. The
                    ' second loop hangs the report under that node, or at the root.
                    rep.Key = uid
                End If
            Next
            ' This loop visits every report, so the access check is repeated. An empty Key places
            ' the report at the root. A non-empty Key with no matching node leaves the report out.
            For Each rep In WhosOn.UserReports.List
                ParentTag = FindNode(TreeCharts.Items, rep.Key)
                If (ParentTag IsNot Nothing OrElse rep.Key.Length = 0) AndAlso rep.HasAccessToSitekey(ThisSite.SiteKey) Then
                    NewTree = New TreeViewItem
                    NewTree.Header = rep.Name
                    NewTree.Tag = rep.ID.ToString
                    If ParentTag IsNot Nothing Then
                        ParentTag.Items.Add(NewTree)
                        ' Only the immediate parent group is expanded, which makes the newly added
                        ' report visible under it.
                        ParentTag.IsExpanded = True
                    Else
                        TreeCharts.Items.Add(NewTree)
                    End If
                    ' Restores the highlight on the current report. This runs inside Fill's
                    ' WhileFilling block, so no reload is triggered.
                    If rep Is SelectedReport Then
                        NewTree.IsSelected = True
                    End If
                End If
            Next

        Catch
            SystemError("SiteControlReports.FillTree", "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes spaces, ampersands and commas, so "Sales &amp; Chat, UK" becomes "SalesChatUK".
    ''' Names that differ only in those characters produce the same tag.
    ''' </summary>
    Private Function NodeName(Name As String) As String
        Name = Name.Replace(" ", "")
        Name = Name.Replace("&", "")
        Name = Name.Replace(",", "")
        Return Name
    End Function

    ''' <summary>
    ''' Depth-first search by Tag through the whole tree, returning the first match or Nothing. Any
    ''' exception, such as a non-TreeViewItem entry, also yields Nothing.
    ''' </summary>
    Private Function FindNode(Items As ItemCollection, Tag As String) As TreeViewItem
        Try
            For Each Item As TreeViewItem In Items
                If Item.Tag.ToString = Tag Then
                    Return Item
                End If
                If Item.Items.Count > 0 Then
                    Dim ChildItem As TreeViewItem
                    ChildItem = FindNode(Item.Items, Tag)
                    If ChildItem IsNot Nothing Then
                        Return ChildItem
                    End If
                End If
            Next
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Used on screen, as the export worksheet name and as the print title. For example, an alert
    ''' report while loading reads "Name (AlertName) (Loading text)".
    ''' </summary>
    Public ReadOnly Property ReportTitle As String
        Get
            If SelectedReport IsNot Nothing Then
                Dim s As String
                s = SelectedReport.Name
                If SelectedReport.HasAlertsSelector Then
                    If ThisAlert IsNot Nothing Then
                        s = s & " (" & ThisAlert.Name & ")"
                    End If
                End If
                If SelectedReport.RequestingData Then
                    s = s & " (" & DefaultTextStrings.Loading & ")"
                End If
                Return s
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' The date row appears for both range and single-date reports. It is hidden when no report is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property DateSelectorVisibility As Visibility
        Get
            If SelectedReport IsNot Nothing Then
                If SelectedReport.AllowFromToDate Or SelectedReport.HasForDate Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property AlertSelectorVisibility As Visibility
        Get
            If SelectedReport IsNot Nothing Then
                If SelectedReport.HasAlertsSelector Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' False only while the selected report reports RequestingData. With no report it is True.
    ''' </summary>
    Public ReadOnly Property NotRequestingEnabled As Boolean
        Get
            If SelectedReport IsNot Nothing Then
                Return Not SelectedReport.RequestingData
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' The same picker serves as "For:" or "From:" depending on the report kind.
    ''' </summary>
    Public ReadOnly Property FromDateLabel As String
        Get
            If SelectedReport IsNot Nothing Then
                If SelectedReport.HasForDate Then
                    Return strFor & ":"
                Else
                    Return strFrom & ":"
                End If
            Else
                Return strFrom & ":"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The day count is inclusive. The 1st to the 14th gives DateDiff 13, plus 1, which is 14 days.
    ''' Single-date reports show only CurrentForDate, and other reports show nothing.
    ''' </summary>
    Public ReadOnly Property SubTitle As String
        Get
            If SelectedReport IsNot Nothing Then
                If SelectedReport.AllowFromToDate Then
                    Dim s As String
                    s = Format(CurrentFromDate, "ddd d MMM yyyy") & " - " & Format(CurrentToDate, "ddd d MMM yyyy")
                    Dim Days As Long
                    Days = DateDiff(DateInterval.Day, CurrentFromDate, CurrentToDate) + 1
                    s = s & " (" & Days.ToString.Trim & " " & strDays & ")"
                    Return s
                ElseIf SelectedReport.HasForDate Then
                    Return Format(CurrentForDate, "ddd d MMM yyyy")
                Else
                    Return ""
                End If
            Else

                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' An empty name tells WPF that every property changed. Any exception thrown by a listener is
    ''' swallowed here.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

#End Region

#Region "GetResults"

    ''' <summary>
    ''' Acts only on a real change to a report node. It ignores changes during filling, empty tags,
    ''' group tags starting with "G", and reselecting the current report. Clearing SelectedResults
    ''' first means GetReportResults fetches the cached set for the new report.
    ''' </summary>
    Private Sub TreeCharts_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Try
            If WhileFilling Then Exit Sub
            If TreeCharts.SelectedItem IsNot Nothing Then
                Dim tvi As TreeViewItem
                tvi = TryCast(TreeCharts.SelectedItem, TreeViewItem)
                If tvi IsNot Nothing Then
                    Dim uid As String = tvi.Tag.ToString
                    If uid.Length > 0 Then
                        If Mid(uid, 1, 1) <> "G" Then
                            Dim Report As WhosOnClientCore.clsUserReport
                            Report = WhosOn.UserReports.ReportForID(CInt(uid))
                            If Report IsNot Nothing Then
                                If Report IsNot SelectedReport Then
                                    SelectedReport = WhosOn.UserReports.ReportForID(CInt(uid))
                                    SelectedResults = Nothing
                                    GetReportResults()
                                    FirePropertyChanged("")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows cached results when they still match the current parameters, and otherwise asks the
    ''' server. A result set is reused only if all of these match: the alert (for alert reports),
    ''' the site, the from date (the For date for single-date reports), the to date, and HasData.
    ''' For example, a set cached for the 1st to the 14th is re-requested after the to date moves to
    ''' the 15th.
    ''' </summary>
    Private Sub GetReportResults()
        Try
            Dim blnRefill As Boolean
            Dim blnRequest As Boolean

            If SelectedReport IsNot Nothing Then

                SelectedResults = SelectedReport.ResultsForSiteKey(ThisSite.SiteKey)
                ' With no cached set for this site, control falls through to the server request
                ' below.
                If SelectedResults IsNot Nothing Then

                    'Test if report has been amended

                    If SelectedReport.HasAlertsSelector Then
                        ' An alert mismatch forces a request without checking the dates.
                        If SelectedResults.AlertNo <> CurrentAlertNo Then
                            blnRefill = True
                        End If
                    End If
                    If Not blnRefill Then
                        ' These Or operators do not short-circuit, so every comparison is
                        ' evaluated. The to date is compared even for single-date reports.
                        If SelectedResults.SiteKey <> ThisSite.SiteKey Or
                            SelectedResults.FromDate <> If(SelectedReport.HasForDate, CurrentForDate, CurrentFromDate) Or SelectedResults.ToDate <> CurrentToDate _
                            Or Not SelectedResults.HasData Then
                            blnRequest = True
                        End If
                    Else
                        blnRequest = True
                    End If

                    If Not blnRequest Then
                        ShowReport(SelectedResults)
                        Exit Sub
                    End If
                End If

                'Get Results from server

                SelectedReport.ExecuteSiteKey = ThisSite.SiteKey
                If SelectedReport.HasForDate Then
                    SelectedReport.ExecuteFromDate = CurrentForDate
                Else
                    SelectedReport.ExecuteFromDate = CurrentFromDate
                End If
                SelectedReport.ExecuteToDate = CurrentToDate
                SelectedReport.ExecuteAlertNo = CurrentAlertNo
                WhosOn.GetReportResults(SelectedReport)
                ' Refreshes the bindings so ReportTitle and NotRequestingEnabled reread the
                ' report's state after the request is sent.
                FirePropertyChanged("")
            End If

        Catch
            SystemError("SiteControlReports.GetReportResults", "")
        End Try
    End Sub

    ''' <summary>
    ''' The four view visibilities split on SelectedReport.Report: table reports get
    ''' ReportVisibility, and chart reports get Chart plus Bar or Pie by ChartType. All four
    ''' collapse when the results have no data.
    ''' </summary>
    Public ReadOnly Property ChartVisibility As Visibility
        Get
            If SelectedResults IsNot Nothing Then
                If SelectedResults.HasData Then
                    If Not SelectedReport.Report Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property BarChartVisibility As Visibility
        Get
            If SelectedResults IsNot Nothing Then
                If SelectedResults.HasData Then
                    If Not SelectedReport.Report And Not SelectedReport.ChartType = WhosOnClientCore.clsUserReport.ChartTypes.Pie Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property PieChartVisibility As Visibility
        Get
            If SelectedResults IsNot Nothing Then
                If SelectedResults.HasData Then
                    If Not SelectedReport.Report And SelectedReport.ChartType = WhosOnClientCore.clsUserReport.ChartTypes.Pie Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property ReportVisibility As Visibility
        Get
            If SelectedResults IsNot Nothing Then
                If SelectedResults.HasData Then
                    If SelectedReport.Report Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' The grouping selector applies only to charts whose labels are dates over a range.
    ''' Single-date reports and tables hide it.
    ''' </summary>
    Public ReadOnly Property GroupOnDateVisibility As Visibility
        'Hide date/time to date/time grouping
        Get
            If SelectedResults IsNot Nothing Then
                If SelectedResults.HasData Then
                    If Not SelectedReport.Report And SelectedReport.ChartLabelIsDate And Not SelectedReport.HasForDate Then
                        Return Visibility.Visible
                    Else
                        Return Visibility.Collapsed
                    End If
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Single-date reports hide the to picker, and so does having no report at all.
    ''' </summary>
    Public ReadOnly Property HasToDateVisibility As Visibility
        Get
            If SelectedReport IsNot Nothing Then
                If Not SelectedReport.HasForDate Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            If SelectedResults IsNot Nothing Then
                Return SelectedResults.LastError
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Visible only when the current result set carries a non-empty error message.
    ''' </summary>
    Public ReadOnly Property LastErrorVisibility As Visibility
        Get
            If SelectedResults IsNot Nothing Then
                If SelectedResults.LastError.Length > 0 Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Result sets belonging to a report other than the selected one are ignored, for example after
    ''' the user has switched reports. An accepted set becomes the report's CurrentResults. When it
    ''' has no data, only the bindings refresh, and the visibility properties hide the views.
    ''' </summary>
    Public Sub ShowReport(ThisResults As WhosOnClientCore.clsUserReportResultSet)
        Try
            If SelectedReport IsNot ThisResults.ThisReport Then Exit Sub
            SelectedReport.CurrentResults = ThisResults
            SelectedResults = ThisResults
            If SelectedResults.HasData Then
                UpdateReport()
            Else
                FirePropertyChanged("")
            End If
        Catch
            SystemError("SiteControlReports.ShowReport", "")
        End Try
    End Sub

    ''' <summary>
    ''' Redraws from SelectedResults without contacting the server. The pickers are synced to the
    ''' executed dates under WhileFilling so that syncing them does not start a new request. The
    ''' period and weekend handlers also call this to regroup chart data.
    ''' </summary>
    Public Sub UpdateReport()
        Try
            If SelectedResults IsNot Nothing Then
                WhileFilling = True
                txtFromDate.SelectedDate = SelectedReport.ExecuteFromDate
                txtToDate.SelectedDate = SelectedReport.ExecuteToDate
                WhileFilling = False

                If SelectedReport.Report Then
                    TabReport.IsSelected = True
                    FillReport()
                Else
                    TabCharts.IsSelected = True
                    FillChart()
                End If
            End If
        Catch
            SystemError("SiteControl.Reports", "")
        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets every reset step run even if one fails. Both FillReport and
    ''' FillChart start from this blank grid, with range selection, column dragging and column
    ''' resizing.
    ''' </summary>
    Private Sub ClearFlexGrid()
        On Error Resume Next
        With FlexGridData 'C1FlexGrid
            .ColumnHeaders.Rows.Clear()
            .ColumnHeaders.Columns.Clear()
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()
            .ColumnFooters.Columns.Clear()
            .ColumnFooters.Rows.Clear()
            .Columns.Clear()
            .Rows.Clear()
            .SelectionMode = C1.WPF.FlexGrid.SelectionMode.CellRange
            If .SelectedItems IsNot Nothing Then
                .SelectedItems.Clear()
            End If
            .Select(0, 0)
            .AllowDragging = C1.WPF.FlexGrid.AllowDragging.Columns
            .AllowResizing = C1.WPF.FlexGrid.AllowResizing.Columns
        End With
    End Sub

    ''' <summary>
    ''' Builds the table view. Headers come from ColumnNames and ColumnAlign (0 left, 1 right, 2
    ''' center), and the SQL type names select the cell type and format. Each result line that
    ''' SplitLine accepts becomes one row. Numeric columns are summed per column to produce the
    ''' optional total and average footer.
    ''' </summary>
    Private Sub FillReport()
        Try
            intRows = 0

            ' VB arrays take an upper bound, so these hold ColumnCount + 1 slots, indexed by
            ' column.
            Dim TotalInteger(SelectedResults.ColumnCount) As Integer
            Dim TotalDouble(SelectedResults.ColumnCount) As Double
            Dim TotalLong(SelectedResults.ColumnCount) As Long
            Dim i As Integer

            ClearFlexGrid()

            With FlexGridData.ColumnHeaders
                .Rows.Add(New C1.WPF.FlexGrid.Row)
                .Rows(0).Height = 28
                For i = 0 To SelectedResults.ColumnCount - 1
                    Dim col As New C1.WPF.FlexGrid.Column
                    col.Header = SelectedResults.ColumnNames(i)
                    Select Case SelectedResults.ColumnAlign(i)
                        Case 0
                            col.HeaderHorizontalAlignment = HorizontalAlignment.Left
                        Case 1
                            col.HeaderHorizontalAlignment = HorizontalAlignment.Right
                        Case 2
                            col.HeaderHorizontalAlignment = HorizontalAlignment.Center
                    End Select
                    Select Case SelectedResults.ColumnTypes(i)
                        Case "integer", "smallint", "int", "tinyint"
                            col.DataType = Type.GetType("System.Int32")
                        Case "bigint"
                            col.DataType = Type.GetType("System.Int64")
                        Case "bit"
                            col.DataType = Type.GetType("System.Boolean")
                        Case "smallmoney", "money", "decimal", "real", "numeric", "float"
                            col.DataType = Type.GetType("System.Double")
                            col.Format = "F2"

                        Case "smalldatetime", "datetime", "date"
                            col.DataType = Type.GetType("System.DateTime")
                            col.Format = "d"

                    End Select
                    col.AllowSorting = True
                    .Columns.Add(col)
                Next
                FlexGridData.AutoSizeFixedColumns(0, FlexGridData.Columns.Count - 1, 3)
            End With

            ' Lines are numbered from 1. SplitLine(i) decides whether line i becomes a row, and
            ' after it the Line*Value(j) calls read that line's columns. intRows counts only the
            ' accepted lines, so it also gives the grid row index.
            For i = 1 To SelectedResults.LinesCount
                If SelectedResults.SplitLine(i) Then
                    intRows += 1

                    FlexGridData.Rows.Add(New C1.WPF.FlexGrid.Row)

                    Dim Integervalue As Integer
                    Dim Longvalue As Long
                    Dim DateValue As Date
                    Dim Doublevalue As Double
                    Dim j As Integer
                    For j = 0 To SelectedResults.ColumnCount - 1

                        Select Case SelectedResults.ColumnTypes(j)

                            Case "integer", "smallint", "int", "tinyint"

                                Integervalue = SelectedResults.LineIntegerValue(j)
                                FlexGridData(intRows - 1, j) = Integervalue

                                TotalInteger(j) += Integervalue

                            Case "bigint"

                                Longvalue = SelectedResults.LineLongValue(j)
                                FlexGridData(intRows - 1, j) = Longvalue
                                TotalLong(j) += Longvalue

                            Case "bit"
                                FlexGridData(intRows - 1, j) = SelectedResults.LineBooleanValue(j)

                            Case "smallmoney", "money", "decimal", "real", "numeric", "float"

                                Doublevalue = SelectedResults.LineDoubleValue(j)
                                FlexGridData(intRows - 1, j) = Doublevalue
                                TotalDouble(j) = TotalDouble(j) + Doublevalue

                            Case "smalldatetime", "datetime", "date"

                                DateValue = SelectedResults.LineDateValue(j)
                                ' A single value with a time of day switches the whole column from
                                ' "d" to "g", so a 09:30 entry makes every date in that column
                                ' show a time.
                                If DateValue.TimeOfDay.TotalMinutes > 0 Then
                                    If FlexGridData.ColumnHeaders.Columns(j).Format <> "g" Then
                                        FlexGridData.ColumnHeaders.Columns(j).Format = "g"
                                    End If
                                End If

                                FlexGridData(intRows - 1, j) = DateValue

                            Case Else

                                FlexGridData(intRows - 1, j) = SelectedResults.LineStringValue(j)

                        End Select
                    Next
                End If
            Next

            ' The footer is written only when rows exist, so the averages never divide by zero.
            If intRows > 0 Then

                With FlexGridData.ColumnFooters
                    .Rows.Add(New C1.WPF.FlexGrid.Row)
                    .Rows(0).FontWeight = FontWeights.Bold
                    For i = 0 To SelectedResults.ColumnCount - 1
                        .Columns.Add(New C1.WPF.FlexGrid.Column)
                        ' The first non-zero accumulator wins, integer before long. A column whose
                        ' integer or long values sum to zero therefore falls through to the double
                        ' total, which is 0.
                        If SelectedResults.ColumnTotal(i) Then
                            If TotalInteger(i) <> 0 Then
                                .Item(0, i) = TotalInteger(i)
                            ElseIf TotalLong(i) <> 0 Then
                                .Item(0, i) = TotalLong(i)
                            Else
                                .Item(0, i) = TotalDouble(i)
                            End If
                        End If
                        ' A column flagged for both total and average shows the average, because
                        ' it is written last to the same cell. Integer averages truncate: 10 over
                        ' 4 rows gives 2. When every accumulator is zero, no average is written.
                        If SelectedResults.ColumnAverage(i) Then
                            If TotalInteger(i) <> 0 Then
                                .Item(0, i) = TotalInteger(i) \ intRows
                            ElseIf TotalLong(i) <> 0 Then
                                .Item(0, i) = TotalLong(i) \ intRows
                            ElseIf TotalDouble(i) <> 0 Then
                                .Item(0, i) = TotalDouble(i) / intRows
                            End If
                        End If
                    Next
                End With

            End If
            AutoSizeCols()
            FirePropertyChanged("")
        Catch
            SystemError("SiteControlReports.FillReport", "")
        End Try
    End Sub

    ''' <summary>
    ''' Table reports export their raw columns, and chart reports export the grouped label and value
    ''' pairs.
    ''' </summary>
    Private Sub BtnExport_Click(sender As Object, e As RoutedEventArgs)
        Try
            If SelectedResults IsNot Nothing Then
                If SelectedReport.Report Then
                    ExportReport()
                Else
                    ExportData()
                End If
            End If
        Catch
            SystemError("SiteControlReports.btnExport", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the chart view. The series type comes from ChartTypeName, while pie reports add one
    ''' PieSeries per item to PieChart instead. The items come grouped from CreateDateResultSet
    ''' using intGroupBy and blnWeekends. Each item also fills a three-column grid of label, value
    ''' and marker, followed by total and average rows.
    ''' </summary>
    Private Sub FillChart()
        Try
            Dim Rows As Integer
            Dim PieCounter As Integer
            Dim strMarker As String
            Dim blnBold As Boolean
            If ThisSite Is Nothing Then Exit Sub
            ClearFlexGrid()
            Labels.Clear()
            intRows = 0
            Chart.ChartLegend.Foreground = MyTheme.TextColorLighter
            PieChart.ChartLegend.Foreground = MyTheme.TextColorLighter
            ' Series is replaced on each fill. It raises no change notification itself, so the
            ' FirePropertyChanged("") at the end makes the chart rebind.
            Series = New LiveCharts.SeriesCollection

            'Convert Database Information.

            With SelectedReport

                Select Case .ChartTypeName
                    Case "Line"
                        Series.Add(New LiveCharts.Wpf.LineSeries())

                    Case "Bar"
                        Series.Add(New LiveCharts.Wpf.ColumnSeries() With {
                        .Title = SelectedReport.Name
                        }
                        )
                    Case "BarVertical"
                        Series.Add(New LiveCharts.Wpf.RowSeries() With {
                        .Title = SelectedReport.Name
                        }
                        )
                    Case "Area"
                        Series.Add(New LiveCharts.Wpf.StackedAreaSeries() With {
                        .Title = SelectedReport.Name
                        }
                        )
                End Select


            End With

            Dim Items As WhosOnClientCore.clsUserReportResultItems

            Items = SelectedResults.CreateDateResultSet(intGroupBy, blnWeekends)

            ' The ChartValues element type must match what the loop adds: Item.Value for integer
            ' data and ValueDouble otherwise.
            If SelectedReport.ChartTypeName <> "Pie" Then
                If Items.ValueIsDouble = False Then
                    Series.Item(0).Values = New LiveCharts.ChartValues(Of Long)
                Else
                    Series.Item(0).Values = New LiveCharts.ChartValues(Of Double)
                End If
            Else
                PieChart.Series.Clear()
            End If


            ' AddGridLine writes to columns 0 to 2, so these three columns must exist before any
            ' line is added.
            With FlexGridData.ColumnHeaders
                .Rows.Add(New C1.WPF.FlexGrid.Row)
                .Columns.Add(New C1.WPF.FlexGrid.Column)
                .Columns.Add(New C1.WPF.FlexGrid.Column)
                .Columns.Add(New C1.WPF.FlexGrid.Column)
                .Rows(0).Height = 28
                .Columns(0).MinWidth = 150
                .Columns(1).HorizontalAlignment = HorizontalAlignment.Right
                .Item(0, 0) = SelectedReport.ChartLabelColumnName
                .Item(0, 1) = SelectedReport.Name
                .Item(0, 2) = ""
            End With


            MaxItem = Nothing  'Used to highlight the highest value
            MinItem = Nothing
            Rows = Items.List.Count
            intRows = 0
            ' The lowest and highest items are looked up only when there are items.
            If Rows > 0 Then
                intRows = Rows
                'Get lowest and highest value
                If Items.ValueIsDouble = False Then
                    MinItem = Items.MinimumItemInteger
                    MaxItem = Items.MaximumItemInteger
                Else
                    MinItem = Items.MinimumItemDouble
                    MaxItem = Items.MaximumItemDouble
                End If
            End If

            strMarker = ""
            For Each Item In Items.List
                If SelectedReport.ChartType <> WhosOnClientCore.clsUserReport.ChartTypes.Pie Then
                    If Items.ValueIsDouble = False Then
                        Series.Item(0).Values.Add(Item.Value)
                    Else
                        Series.Item(0).Values.Add(Item.ValueDouble)
                    End If
                    Labels.Add(Item.Label)
                Else
                    PieCounter += 1
                    ' At most 19 slices are drawn. With 25 items, the last 6 appear only in the
                    ' grid.
                    If PieCounter < 20 Then
                        Dim pie As New LiveCharts.Wpf.PieSeries
                        pie.Values = New LiveCharts.ChartValues(Of Long)
                        pie.Values.Add(Item.Value)
                        pie.Title = Item.Label
                        pie.DataLabels = True
                        PieChart.Series.Add(pie)
                    End If

                End If

                ' Marking needs more than two rows, because with two rows every row would be
                ' either the lowest or the highest. Unlabelled items are never marked. When one
                ' item is both, the lowest check wins.
                If Rows > 2 Then
                    'Mark lowest and highest values in report
                    strMarker = ""
                    blnBold = False
                    If Item.Label.Length > 0 Then
                        If Item Is MinItem Then
                            strMarker = strLowest
                            blnBold = True
                        ElseIf Item Is MaxItem Then
                            strMarker = strHighest
                            blnBold = True
                        Else
                            strMarker = ""
                            blnBold = False
                        End If
                    End If
                End If

                If Items.ValueIsDouble = False Then
                    AddGridLine(Item.LabelFullDate, Item.Value.ToString, blnBold, strMarker)
                Else
                    AddGridLine(Item.LabelFullDate, Item.ValueDouble.ToString, blnBold, strMarker)
                End If
            Next

            'Draw Total lines

            If Rows > 0 Then
                ' Integer averages truncate: a total of 10 over 4 rows gives 2. Double averages
                ' round to two places: 10 over 3 gives 3.33.
                If Items.ValueIsDouble = False Then
                    Dim Total As Long
                    Total = Items.TotalInteger
                    AddGridLine(strTotal, Total.ToString, True, "")
                    AddGridLine(strAverage, (Total \ Rows).ToString, False, "")
                Else
                    Dim Total, Average As Double
                    Total = Items.TotalDouble
                    Average = Total / Rows
                    Average = Math.Round(Average, 2)
                    AddGridLine(strTotal, Total.ToString, True, "")
                    AddGridLine(strAverage, Average.ToString, True, "")
                End If
            End If
            AutoSizeCols()
            FirePropertyChanged("")
        Catch
            SystemError("SiteControlReports.FillChart", "")
        End Try
    End Sub

    ''' <summary>
    ''' When there are columns but no rows, a hidden row is added so the grid has a row before
    ''' AutoSizeColumns runs. Errors are ignored.
    ''' </summary>
    Private Sub AutoSizeCols()
        Try
            If FlexGridData.Columns.Count > 0 Then
                If FlexGridData.Rows.Count = 0 Then
                    Dim row As New C1.WPF.FlexGrid.Row
                    row.Visible = False
                    FlexGridData.Rows.Add(row)
                End If
                FlexGridData.AutoSizeColumns(0, FlexGridData.Columns.Count - 1, 3, True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends a row at the end and fills label, value and marker. It expects the three columns
    ''' that FillChart creates, and it swallows errors.
    ''' </summary>
    Private Sub AddGridLine(FieldName As String, Value As String, Optional Bold As Boolean = False, Optional Message As String = "")
        Try
            Dim Item As C1.WPF.FlexGrid.Row
            Item = New C1.WPF.FlexGrid.Row
            If Bold Then
                Item.FontWeight = FontWeights.Bold
            End If
            FlexGridData.Rows.Add(Item)
            Dim intI As Integer
            intI = FlexGridData.Rows.Count - 1
            FlexGridData(intI, 0) = FieldName
            FlexGridData(intI, 1) = Value
            FlexGridData(intI, 2) = Message
        Catch
        End Try
    End Sub


#End Region

#Region "Date and Alert Selectors"
    ''' <summary>
    ''' A single-date report re-requests on every change. A range report re-requests only when the
    ''' from date actually differs. A cleared picker makes .Value throw, and the empty Catch ignores
    ''' that.
    ''' </summary>
    Private Sub TxtFromDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        Try

            If WhileFilling Then Exit Sub
            If SelectedReport IsNot Nothing AndAlso SelectedReport.HasForDate Then
                CurrentForDate = txtFromDate.SelectedDate.Value
                GetReportResults()
            Else
                If CurrentFromDate <> txtFromDate.SelectedDate.Value Then
                    CurrentFromDate = txtFromDate.SelectedDate.Value
                    GetReportResults()
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Requests new results only when the to date really changed.
    ''' </summary>
    Private Sub TxtToDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If WhileFilling Then Exit Sub
            If CurrentToDate <> txtToDate.SelectedDate.Value Then
                CurrentToDate = txtToDate.SelectedDate.Value
                GetReportResults()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Regrouping reuses the loaded results through UpdateReport, so no server request is made.
    ''' </summary>
    Private Sub CmboPeriod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If WhileFilling Then Exit Sub
            If intGroupBy <> cmboPeriod.SelectedIndex Then
                intGroupBy = cmboPeriod.SelectedIndex
                UpdateReport()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Both weekend handlers act only on an actual state change, and they redraw from the loaded
    ''' results.
    ''' </summary>
    Private Sub ChkIncludeWeekends_Checked(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If WhileFilling Then Exit Sub
        If blnWeekends = False Then
            blnWeekends = True
            UpdateReport()
        End If
    End Sub

    Private Sub ChkIncludeWeekends_Unchecked(sender As Object, e As RoutedEventArgs)
        On Error Resume Next
        If WhileFilling Then Exit Sub
        If blnWeekends = True Then
            blnWeekends = False
            UpdateReport()
        End If
    End Sub

    ''' <summary>
    ''' Parses the AlertNo back from the item's Tag and finds the matching alert for ReportTitle. It
    ''' then re-requests, because GetReportResults sees the cached AlertNo differ.
    ''' </summary>
    Private Sub CmboAlert_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If WhileFilling Then Exit Sub
            Dim NewItem As ComboBoxItem
            NewItem = TryCast(cmboAlert.SelectedItem, ComboBoxItem)
            If NewItem Is Nothing Then Exit Sub
            If CurrentAlertNo <> CInt(NewItem.Tag.ToString) Then
                CurrentAlertNo = CInt(NewItem.Tag.ToString)
                For Each AlertItem In ThisSite.Alerts
                    If AlertItem.AlertNo = CurrentAlertNo Then
                        ThisAlert = AlertItem
                        Exit For
                    End If
                Next
                GetReportResults()
            End If
        Catch
            SystemError("SiteControlReports.cmboAlert", "")
        End Try
    End Sub

#End Region

#Region "Export to Excel"

    ''' <summary>
    ''' Produces the report's export name followed by "(" and the site's file domain and ")". After
    ''' that comes the from-to range or the single date in yyyy-MM-dd form, then ".xlsx". The dates
    ''' come from the results, not from the pickers.
    ''' </summary>
    Private Function ExportFileName() As String

        Dim strFilename As String
        strFilename = SelectedReport.ExportFileName & "(" & ThisSite.DomainForFile & ")"

        If SelectedReport.AllowFromToDate Then
            strFilename = strFilename & " " & SelectedResults.FromDate.ToString("yyyy-MM-dd") & "-" & SelectedResults.ToDate.ToString("yyyy-MM-dd")
        ElseIf SelectedReport.HasForDate Then
            strFilename = strFilename & " " & SelectedResults.FromDate.ToString("yyyy-MM-dd")
        End If
        strFilename = strFilename & ".xlsx"
        Return strFilename
    End Function

    ''' <summary>
    ''' Writes the table view to a new workbook. Row 0 holds a bold title merged across all columns,
    ''' row 2 the headers, and rows 3 onward one row per accepted line. A SUM formula follows a
    ''' blank row under any column flagged for totals.
    ''' </summary>
    Private Sub ExportReport()
        Try
            Dim dlg As New Microsoft.Win32.SaveFileDialog
            Dim strFile As String

            strFile = ExportFileName()
            dlg.Filter = "Excel File (*.xlsx)|*.xlsx"
            dlg.FileName = strFile
            ' ShowDialog returns Boolean?, so a cancelled or closed dialog (False or Nothing) ends
            ' the export.
            If dlg.ShowDialog Then
                strFile = dlg.FileName
            Else
                Exit Sub
            End If
            If strFile.Length = 0 Then Exit Sub

            GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
            Dim XlFile As New GemBox.Spreadsheet.ExcelFile
            Dim Ws As GemBox.Spreadsheet.ExcelWorksheet = XlFile.Worksheets.Add(ReportTitle)

            Dim strHeader As String = Me.Name & " " & ThisSite.SiteName & " (" & ThisSite.Domain & ") " & IIf(SelectedReport.AllowFromToDate Or SelectedReport.HasForDate, SubTitle, "").ToString

            Ws.Cells.Item(0, 0).Value = strHeader
            Ws.Cells.Item(0, 0).Style.Font.Weight = 700
            Ws.Cells.Item(0, 0).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Left
            Ws.Cells.GetSubrangeAbsolute(0, 0, 0, SelectedResults.ColumnCount - 1).Merged = True

            Dim intRow As Integer = 2
            Dim intType As Integer
            For i = 0 To SelectedResults.ColumnCount - 1
                ' The width is the header length plus 2, with a minimum of 10, and date columns
                ' use 25. AddCol scales the value by 255.
                intType = SelectedResults.ColumnNames(i).Length + 2
                If intType < 10 Then intType = 10
                Select Case SelectedResults.ColumnTypes(i)
                    Case "datetime", "smalldatetime", "date"
                        intType = 25
                End Select
                AddCol(Ws, intRow, i, SelectedResults.ColumnNames(i), intType, SelectedResults.ColumnAlign(i))
            Next
            intRow += 1

            For i = 1 To SelectedResults.LinesCount
                If SelectedResults.SplitLine(i) Then
                    For j = 0 To SelectedResults.ColumnCount - 1
                        Select Case SelectedResults.ColumnTypes(j)
                            Case "integer", "smallint", "int", "tinyint"
                                Ws.Cells.Item(intRow, j).Value = SelectedResults.LineIntegerValue(j)
                            Case "bigint"
                                Ws.Cells.Item(intRow, j).Value = SelectedResults.LineLongValue(j)
                            Case "bit"
                                Ws.Cells.Item(intRow, j).Value = SelectedResults.LineBooleanValue(j)
                            Case "smallmoney", "money", "decimal", "real", "numeric", "float"
                                Ws.Cells.Item(intRow, j).Value = SelectedResults.LineDoubleValue(j)
                            Case "smalldatetime", "datetime", "date"
                                Ws.Cells.Item(intRow, j).Value = SelectedResults.LineDateValue(j)
                            Case Else
                                Ws.Cells.Item(intRow, j).Value = SelectedResults.LineStringValue(j)
                        End Select
                    Next
                    intRow += 1
                End If
            Next

            Dim strCol As String
            Dim Col As Integer
            For Col = 0 To SelectedResults.ColumnCount - 1
                If SelectedResults.ColumnTotal(Col) Then
                    'Draw total line.
                    strCol = WorkSheetColID(Col)
                    ' Data starts at zero-based row 3, which is sheet row 4, and ends at
                    ' zero-based intRow - 1, which is sheet row intRow. With 5 lines, intRow is 8,
                    ' so the formula =SUM(B4:B8) goes to zero-based row 9.
                    Ws.Cells.Item(intRow + 1, Col).Formula = "=SUM(" & strCol & "4:" & strCol & intRow.ToString & ")"
                End If
            Next

            XlFile.Save(strFile)
            Try
                ' Opens the saved file with its associated application. A failure to launch is
                ' ignored.
                Process.Start(strFile)
            Catch
            End Try

        Catch

            SystemError("SiteControlReports.ExportReport", "")

        End Try
    End Sub
    ''' <summary>
    ''' Exports the chart's grouped items as two columns, label and value, using the same title and
    ''' header rows as ExportReport. Label cells use TextLabel when it is non-empty and the item's
    ''' date otherwise. The title is merged over a fixed nine columns.
    ''' </summary>
    Private Sub ExportData()
        Try
            Dim strFile As String
            Dim ChosenFile As Boolean?
            Dim dlg As New Microsoft.Win32.SaveFileDialog
            strFile = ExportFileName()
            dlg.Filter = "Excel File (*.xlsx)|*.xlsx"
            dlg.FileName = strFile
            ChosenFile = dlg.ShowDialog
            If ChosenFile Then
                strFile = dlg.FileName
            Else
                Exit Sub
            End If
            If strFile.Length = 0 Then Exit Sub

            GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
            Dim XlFile As New GemBox.Spreadsheet.ExcelFile
            Dim Ws As GemBox.Spreadsheet.ExcelWorksheet = XlFile.Worksheets.Add(ReportTitle)

            Dim strHeader As String = Me.Name & " " & ThisSite.SiteName & " (" & ThisSite.Domain & ") " & IIf(SelectedReport.AllowFromToDate Or SelectedReport.HasForDate, SubTitle, "").ToString

            Ws.Cells.Item(0, 0).Value = strHeader
            Ws.Cells.Item(0, 0).Style.Font.Weight = 700
            Ws.Cells.Item(0, 0).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Left
            Ws.Cells.GetSubrangeAbsolute(0, 0, 0, 8).Merged = True
            Dim Items As WhosOnClientCore.clsUserReportResultItems

            Items = SelectedResults.CreateDateResultSet(intGroupBy, blnWeekends)
            Dim intRow As Integer = 2
            If SelectedReport.ChartLabelIsDate Then
                AddCol(Ws, intRow, 0, SelectedReport.ChartLabelColumnName, 20, 2)
            Else
                AddCol(Ws, intRow, 0, SelectedReport.ChartLabelColumnName, 25, 0)
            End If

            AddCol(Ws, intRow, 1, SelectedReport.Name, 15, 1)

            intRow += 1

            For Each Item In Items.List
                Ws.Cells.Item(intRow, 0).Value = IIf(Item.TextLabel.Length > 0, Item.TextLabel, Item.Dated)
                If Items.ValueIsDouble = False Then
                    Ws.Cells.Item(intRow, 1).Value = Item.Value
                Else
                    Ws.Cells.Item(intRow, 1).Value = Item.ValueDouble
                End If
                intRow += 1
            Next

            ' Sums column B from sheet row 4 through the last item row, leaving one blank row
            ' between the data and the total.
            Ws.Cells.Item(intRow + 1, 1).Formula = "=SUM(B4:B" & intRow.ToString & ")"

            XlFile.Save(strFile)
            Try
                Process.Start(strFile)
            Catch
            End Try
        Catch

            SystemError("SiteControlReports.ExportReport", "")

        End Try
    End Sub

    ''' <summary>
    ''' Maps a zero-based column index to its letters: 0 is A, 25 is Z, 26 is AA, and 27 is AB. Only
    ''' the single-A prefix is produced, which covers indexes up to 51 (AZ).
    ''' </summary>
    Private Function WorkSheetColID(Col As Integer) As String
        Dim strCol As String
        If Col < 26 Then
            strCol = Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Col + 1, 1)
        Else
            Col = Col - 26
            strCol = "A" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Col + 1, 1)
        End If
        Return strCol
    End Function

    ''' <summary>
    ''' Writes a bold header cell and sets the column width to Width times 255. Align 1 right-aligns
    ''' and 2 centres the whole column, while any other value leaves the default.
    ''' </summary>
    Private Sub AddCol(Ws As GemBox.Spreadsheet.ExcelWorksheet, Row As Integer, Col As Integer, Header As String, Width As Integer, Optional Align As Integer = 0)
        Try
            Ws.Cells.Item(Row, Col).Value = Header
            Ws.Columns(Col).Width = Width * 255
            Ws.Cells.Item(Row, Col).Style.Font.Weight = 700
            Select Case Align
                Case 1
                    Ws.Columns(Col).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Right
                Case 2
                    Ws.Columns(Col).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Center
            End Select
        Catch
            SystemError("SiteControlReports.AddCol", "")
        End Try
    End Sub

#End Region

    Private Sub BtnPrint_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Prints whichever grid content is loaded, table or chart summary, titled with
            ' ReportTitle and scaled to the page width.
            FlexGridData.Print(ReportTitle, C1.WPF.FlexGrid.ScaleMode.PageWidth, New Thickness(10), 100)
        Catch
            SystemError("SiteControlReports.btnPrint", "")
        End Try
    End Sub

    Public Property Series As LiveCharts.SeriesCollection

    ''' <summary>
    ''' Chart labels, one per non-pie item, added in the same order as the series values. FillChart
    ''' clears them first.
    ''' </summary>
    Public Property Labels As New List(Of String)

    Public Property Formatter As Func(Of Integer, String)

End Class
