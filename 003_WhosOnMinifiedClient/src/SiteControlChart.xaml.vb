' Shows one site's per-day visitor totals as a WPF line chart bound to this instance, and exports
' the same totals to an Excel workbook. FillChart rebuilds Series and Labels from
' ThisSite.TotalsByDay, then raises PropertyChanged with an empty name so every binding reads them
' again. CurrentSite and CurrentSiteCount record what was last drawn so repeated calls can be
' skipped. The weekend toggles and the close button reset that record to force a rebuild. Export
' writes a title, headers and one row per past day, saves the file and tries to open it.
Imports System.ComponentModel
Imports System.Windows
Imports LiveCharts
Imports System.Threading
Imports Microsoft.Win32
Imports GemBox.Spreadsheet


Public Class SiteControlChart
  Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public SiteView As SiteControl
    Public ThisSite As WhosOnClientCore.clsSite
    Public ViewingDate As Date
    ''' <summary>
    ''' Holds the full TotalsByDay count from the last successful fill, including today and any
    ''' skipped weekend days, and drives StepCount.
    ''' </summary>
    Private intValues As Integer
    Private blnWeekends As Boolean = True
    ''' <summary>
    ''' CurrentSite and CurrentSiteCount together mark the site object and day count the chart was
    ''' last built for.
    ''' </summary>
    Private CurrentSite As WhosOnClientCore.clsSite
    Private CurrentSiteCount As Integer

    Public Sub New()
        Me.InitializeComponent()
        Me.Formatter = Function(value) value.ToString
        ' Bindings in the view resolve against this instance, so they can read Series, Labels,
        ' Formatter, StepCount and IncludeWeekends.
        Me.DataContext = Me
    End Sub
    Public Property Series As SeriesCollection
    Public Property Labels As New List(Of String)
    Public Property Formatter As Func(Of Integer, String)

    Public Sub Refresh()
        On Error Resume Next
        ' An empty property name tells WPF that every property changed, so all bindings refresh
        ' after Series is replaced.
        FirePropertyChanged("")
    End Sub

    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property StepCount As Integer
        Get
            ' For example, 15 entries give 1, 30 give 3 and 45 give 4.
            Select Case intValues
                Case 0 To 20
                    Return 1
                Case 21 To 40
                    Return 3
                Case Else
                    Return 4

            End Select
        End Get
    End Property

    Public ReadOnly Property IncludeWeekends As Boolean
        Get
            Return blnWeekends
        End Get
    End Property


    Public Sub FillChart()
        Dim Totals As WhosOnClientCore.clsDayTotals
        Dim IsWeekEnd As Boolean

        Try
            If ThisSite Is Nothing Then
                Exit Sub
            End If


            ' The rebuild is skipped only when the same site object still has the same number of
            ' days. A changed value inside an existing day is not redrawn until the count changes
            ' or the cache is reset.
            If ThisSite Is CurrentSite Then
                If ThisSite.TotalsByDay.Count = CurrentSiteCount Then
                    'GRID ALREADY READY FOR THIS SITE AND DAY COUNT
                    Exit Sub
                End If
            End If


            Labels.Clear()

            'ANY PROSPECTS FOR THIS SITE
            Dim HasProspects As Boolean = False
            ' The Prospects series is added only if at least one day has prospects. That decides
            ' whether Chats sits at index 2 or 3.
            For Each Totals In ThisSite.TotalsByDay
                If Totals.NoProspects > 0 Then
                    HasProspects = True
                    Exit For
                End If
            Next


            ' A new collection is built rather than the old one being cleared. Refresh then tells
            ' the bindings to pick up the replacement.
            Series = New LiveCharts.SeriesCollection
            Series.Add(New LiveCharts.Wpf.LineSeries With {.Title = Globals.DefaultTextStrings.TotalVisitors, .Values = New ChartValues(Of Integer)})
            Series.Add(New LiveCharts.Wpf.LineSeries With {.Title = Globals.DefaultTextStrings.NewVisitors, .Values = New ChartValues(Of Integer)})
            If HasProspects Then
                Series.Add(New LiveCharts.Wpf.LineSeries With {.Title = Globals.DefaultTextStrings.Prospects, .Values = New ChartValues(Of Integer)})
            End If
            Series.Add(New LiveCharts.Wpf.LineSeries With {.Title = Globals.DefaultTextStrings.Chats, .Values = New ChartValues(Of Integer)})

            For Each Totals In ThisSite.TotalsByDay
                ' The day matching the site's current date is left out, so a partly counted day is
                ' not plotted.
                If Totals.ForDate.Date <> ThisSite.SiteCurrentTime.Date Then 'LEAVE OUT DATE TODAY

                    'WEEKEND?
                    If Totals.ForDate.DayOfWeek = DayOfWeek.Sunday Or Totals.ForDate.DayOfWeek = DayOfWeek.Saturday Then
                        IsWeekEnd = True
                    Else
                        IsWeekEnd = False
                    End If

                    'ADD DATA IF NOT WEEKEND OR IF WEEKENDS CHECKED
                    If blnWeekends Or Not IsWeekEnd Then
                        Series(0).Values.Add(Totals.NoVisitorsToday)
                        Series(1).Values.Add(Totals.NoNewVisitorsToday)
                        ' These indexes must match the order in which the series were added above.
                        If HasProspects Then
                            Series(2).Values.Add(Totals.NoProspects)
                            Series(3).Values.Add(Totals.NoChatRequests)

                        Else
                            Series(2).Values.Add(Totals.NoChatRequests)
                        End If
                        ' Only en-US puts the month first; every other culture puts the day first.
                        If Thread.CurrentThread.CurrentCulture.Name = "en-US" Then
                            Labels.Add(Totals.ForDate.ToString("MM/dd"))
                        Else
                            Labels.Add(Totals.ForDate.ToString("dd/MM"))
                        End If
                    End If
                End If
            Next

            ' The cache is recorded only after a successful build. Any exception falls through to
            ' the reset below, so the next call tries again.
            CurrentSite = ThisSite
            CurrentSiteCount = ThisSite.TotalsByDay.Count
            intValues = ThisSite.TotalsByDay.Count 'SET NO VALUES IN GRAPH
            Refresh()
            Exit Sub
        Catch
        End Try
        CurrentSite = Nothing
        CurrentSiteCount = 0
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Try
            If SiteView IsNot Nothing Then
                ' Clearing the cache makes the next FillChart rebuild even if the site and its day
                ' count are unchanged.
                CurrentSite = Nothing
                CurrentSiteCount = 0
                SiteView.CloseChart()
            End If
        Catch
        End Try

    End Sub

    Private Sub chkWeekends_Checked(sender As Object, e As RoutedEventArgs)
        blnWeekends = True
        ' Zeroing the count defeats the cache check, so the chart is rebuilt with the new weekend
        ' setting.
        CurrentSiteCount = 0
        FillChart()
    End Sub

    Private Sub chkWeekends_Unchecked(sender As Object, e As RoutedEventArgs)
        blnWeekends = False
        CurrentSiteCount = 0
        FillChart()
    End Sub

    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
        Export()
    End Sub

    Private Sub Export()
        Dim File As SaveFileDialog
        Dim Row As Integer
        Dim Totals As WhosOnClientCore.clsDayTotals

        Try
            File = New SaveFileDialog
            ' The suggested file name joins the localized Summary text with the site's
            ' DomainForFile.
            Dim errstr As String = Globals.TextString("lblTabSiteSummary", "Summary", "", "", "") & "_" & ThisSite.DomainForFile & ".xlsx"
            File.Filter = "Excel File (*.xlsx)|*.xlsx"
            File.FileName = errstr
            ' Cancelling the dialog leaves the method without writing anything.
            If File.ShowDialog Then
                errstr = File.FileName
            Else
                Exit Sub
            End If
            If errstr.Length = 0 Then
                Exit Sub
            End If

            SpreadsheetInfo.SetLicense("GEMBOX-SPREADSHEET-LICENSE-KEY")
            Dim Xl As New ExcelFile
            Dim Wsheet = Xl.Worksheets.Add(Globals.TextString("lblTabSiteSummary", "Summary", "", "", ""))

            'TITLE
            Dim Title As String = Globals.TextString("lblTabSiteSummary", "Summary", "", "", "") & " " & ThisSite.SiteName & " (" & ThisSite.Domain & ")"
            Wsheet.Cells(0, 0).Value = Title
            Wsheet.Cells(0, 0).Style.Font.Weight = ExcelFont.BoldWeight
            Wsheet.Cells(0, 0).Style.HorizontalAlignment = GemBox.Spreadsheet.HorizontalAlignmentStyle.Left
            ' The title is merged across columns 0 to 5.
            Wsheet.Cells.GetSubrangeAbsolute(0, 0, 0, 5).Merged = True

            'COLUMN HEADERS
            AddCol(Wsheet, 0, Globals.TextString("txtDate", "Date", "", "", ""), 15, 2)
            AddCol(Wsheet, 1, Globals.DefaultTextStrings.TotalVisitors, 12, 1)
            AddCol(Wsheet, 2, Globals.DefaultTextStrings.NewVisitors, 12, 1)
            AddCol(Wsheet, 3, Globals.DefaultTextStrings.Prospects, 12, 1)
            AddCol(Wsheet, 4, Globals.DefaultTextStrings.Chats, 12, 1)
            AddCol(Wsheet, 5, Globals.DefaultTextStrings.MissedChats, 12, 1)
            AddCol(Wsheet, 6, Globals.TextString("lblRating", "Rating", "", "", ""), 12, 1)
            AddCol(Wsheet, 7, Globals.TextString("lblSentiment", "Sentiment", "", "", ""), 12, 1)
            ' Data starts at row 3, after the title in row 0, a blank row 1 and the headers in row
            ' 2.
            Row = 3

            ' Unlike the chart, the export includes weekends whatever the checkbox says, and it
            ' always includes the Prospects column.
            For Each Totals In ThisSite.TotalsByDay
                If Totals.ForDate.Date <> ThisSite.SiteCurrentTime.Date Then 'LEAVE OUT DATE TODAY
                    Wsheet.Cells(Row, 0).Value = Totals.ForDate.Date
                    Wsheet.Cells(Row, 1).Value = Totals.NoVisitorsToday
                    Wsheet.Cells(Row, 2).Value = Totals.NoNewVisitorsToday
                    Wsheet.Cells(Row, 3).Value = Totals.NoProspects
                    Wsheet.Cells(Row, 4).Value = Totals.NoChatRequests
                    Wsheet.Cells(Row, 5).Value = Totals.NoChatsMissed
                    Wsheet.Cells(Row, 6).Value = Totals.AverageRating
                    Wsheet.Cells(Row, 7).Value = Totals.AverageSentiment
                    Row += 1
                End If
            Next

            'SAVE AND OPEN
            Xl.Save(errstr)
            ' The workbook is already saved at this point, so a failure to open it with the
            ' default application is ignored.
            Try
                System.Diagnostics.Process.Start(errstr)
            Catch
            End Try
        Catch
           ' Any failure in building or saving the workbook is reported through the global error
           ' handler instead of being raised.
           Globals.SystemError("SiteControlChart.Export", "")
        End Try
    End Sub

    Private Sub AddCol(Ws As GemBox.Spreadsheet.ExcelWorksheet, Col As Integer, Header As String, Width As Integer, Optional Align As Integer = 0)
        'Align=1 RIGHT, Align=2 CENTER
        Try
            Ws.Cells(2, Col).Value = Header
            ' Width is given in characters and scaled by 255 into the worksheet's column width
            ' units. For example, 12 becomes 3060.
            Ws.Columns(Col).Width = Width * 255
            Ws.Cells(2, Col).Style.Font.Weight = ExcelFont.BoldWeight
            ' The alignment is set on the whole column, so it covers both the header and the data
            ' cells. An Align of 0 leaves the default alignment.
            Select Case Align
                Case 1
                    Ws.Columns(Col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
                Case 2
                    Ws.Columns(Col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Center
            End Select
        Catch
            Globals.SystemError("SiteControlChart.AddCol", "")
        End Try
    End Sub

End Class
