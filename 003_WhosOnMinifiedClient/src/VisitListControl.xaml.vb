' Shows one site's previous visits for a single day in a grid, with group, type, alert and text
' filters, a detail panel for the selected visit and an export to an xlsx workbook. Changing a
' filter or the date goes through UpdateVisitListView, which fetches the day's data, marks the
' grid as loading and starts a short timer. The timer tick rebuilds the shared view, shows or
' hides the grid, refills the alert combo and raises property changes. The control is its own
' DataContext, so bindings re-read Header, ExportEnabled and VisitDetailVisibility whenever
' FirePropertyChanged names them. ThisSite must be set before any update; otherwise the failure is
' reported through SystemError.
Imports Microsoft.Win32
Imports GemBox.Spreadsheet
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading
Imports System.ComponentModel
Imports C1.WPF.FlexGrid

Public Class VisitListControl
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public WhosOn As clsServer
	Public ThisSite As clsSite
	''' <summary>
	''' Defaults to today's local date, but CurrentDayNeedsUpdate compares it with the site's own
	''' current date.
	''' </summary>
	Public ViewingDate As Date = Now.Date

#Region "Initialise"
	''' <summary>
	''' Created on the first UpdateVisitListView and reused afterwards, so ViewVisitors stays the
	''' default view over the same collection.
	''' </summary>
	Private VisitList As colPreviousVisitsListView
	Private ViewVisitors As System.Windows.Data.CollectionView
	Private ThisVisitListDay As clsVisitListForDate
	''' <summary>
	''' True from UpdateVisitListView until the timer tick finishes; meanwhile Header shows the
	''' loading text and ExportEnabled is False.
	''' </summary>
	Private blnLoadingGrid As Boolean

	''' <summary>
	''' A 50 ms one-shot timer: the tick stops it first, so several Start calls made before it fires
	''' lead to a single rebuild.
	''' </summary>
	Private ReadOnly LoadTimer As DispatcherTimer

	Private ReadOnly VisitDetailView As New VisitDetailControl
	Private VisitDetailVisible As Boolean
	Private SelectedVisit As clsVisitList
	Private VisibleCount As Integer
	Private WithEvents VisitSearch As New SearchInputControl
	Private SearchText As String = ""
	''' <summary>
	''' Set while FillAlertsCombo fills the combo, so the SelectionChanged raised by setting
	''' IsSelected does not start another reload.
	''' </summary>
	Private blnWF As Boolean

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.DataContext = Me
		LoadTimer = New DispatcherTimer With {
			.Interval = TimeSpan.FromMilliseconds(50)
		}
		LoadTimer.Stop()
		' The timer only runs when UpdateVisitListView or a search request starts it.
		AddHandler LoadTimer.Tick, AddressOf LoadTimer_Tick

		ContentVisitDetail.Content = VisitDetailView

		VisitSearch.SearchMargin = 0
		ContentSearch.Content = VisitSearch

		ClearFlexGrid()

	End Sub

	''' <summary>
	''' Removes row headers, blocks column dragging and resizing, and installs the custom cell
	''' factory and group header converter; On Error Resume Next skips any setting that fails and
	''' applies the rest.
	''' </summary>
	Private Sub ClearFlexGrid()
		On Error Resume Next

		With FlexGridData

			.RowHeaders.Rows.Clear()
			.RowHeaders.Columns.Clear()
			.AllowDragging = AllowDragging.None
			.AllowResizing = AllowResizing.None
			.ColumnHeaders.Rows(0).Height = 28

			.CellFactory = New clsFlexGridCellFactory
			.GroupHeaderConverter = New clsFlexGridGroupHeaderConverter

		End With

	End Sub

	Public Sub Refresh()
		On Error Resume Next

		' An empty property name tells WPF bindings that every property changed, so all bound
		' values are re-read.
		FirePropertyChanged("")

	End Sub

#End Region

#Region "Properties"

	Public ReadOnly Property CornerRadius As Integer
		Get
			Return MyTheme.CornerRadius
		End Get
	End Property

	''' <summary>
	''' Stored on ThisSite so the choice stays with the site; with no site the getter returns 0 and
	''' the setter does nothing, and only a real change triggers a reload.
	''' </summary>
	Public Property GroupByIndex As Integer
		Get
			If ThisSite IsNot Nothing Then
				Return ThisSite.ShowVisitListGroupBy
			End If
		End Get
		Set
			If ThisSite IsNot Nothing Then
				If Value <> ThisSite.ShowVisitListGroupBy Then
					ThisSite.ShowVisitListGroupBy = Value
					UpdateVisitListView()
				End If
			End If
		End Set
	End Property

	Public Property ShowTypeIndex As Integer
		Get
			If ThisSite IsNot Nothing Then
				Return ThisSite.ShowVisitListOfType
			End If
		End Get
		Set
			If ThisSite IsNot Nothing Then
				If Value <> ThisSite.ShowVisitListOfType Then
					ThisSite.ShowVisitListOfType = Value
					UpdateVisitListView()
				End If
			End If
		End Set
	End Property

	Public ReadOnly Property VisitDetailVisibility As Visibility
		Get
			If VisitDetailVisible Then
				Return Visibility.Visible
			Else
				Return Visibility.Collapsed
			End If
		End Get
	End Property

	Public ReadOnly Property ExportEnabled As Boolean
		Get
			' Export needs a finished load and at least one visit for the day.
			If blnLoadingGrid = False AndAlso ThisVisitListDay IsNot Nothing AndAlso ThisVisitListDay.Visits.Count > 0 Then
				Return True
			End If
			Return False
		End Get
	End Property

	''' <summary>
	''' Returns False only when the viewed date is the site's current date and the data is at most
	''' two minutes old; with LastUpdated at 10:00, DateDiff gives 2 at 10:02 (False) and 3 at 10:03
	''' (True), and any other date or a missing day or site gives True.
	''' </summary>
	Public ReadOnly Property CurrentDayNeedsUpdate As Boolean
		Get
			If ThisVisitListDay IsNot Nothing AndAlso ThisSite IsNot Nothing _
			  AndAlso ViewingDate.Date = ThisSite.SiteCurrentTime.Date Then
				If DateDiff(DateInterval.Minute, ThisVisitListDay.LastUpdated, Now) > 2 Then Return True
				Return False
			End If
			Return True
		End Get
	End Property

#End Region

	''' <summary>
	''' Exceptions thrown by binding handlers are swallowed here.
	''' </summary>
	Public Sub FirePropertyChanged(ByVal name As String)
		Try
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
		Catch
		End Try
	End Sub

#Region "Visit List"

	Public Sub UpdateVisitListView()
		Try

			'Kill any visitor details
			CloseVisitDetail()

			If VisitList Is Nothing Then
				VisitList = New colPreviousVisitsListView()
				ViewVisitors = CType(CollectionViewSource.GetDefaultView(VisitList), CollectionView)
			End If

			blnLoadingGrid = True
			' The day is replaced now, but the grid is rebuilt later in LoadTimer_Tick; until then
			' Header reports loading.
			ThisVisitListDay = ThisSite.VisitListForDate(ViewingDate)

			FirePropertyChanged("Header")
			FirePropertyChanged("ExportEnabled")

			LoadTimer.Start()

		Catch
			SystemError("VisitListControl.UpdateVisitListView", "")

		End Try

	End Sub

	Public Sub LoadTimer_Tick(sender As Object, e As EventArgs)
		Try
			' Stopped first so each Start produces exactly one tick.
			LoadTimer.Stop()

			Dim sw As New Stopwatch
			sw.Start()

			' Update applies the site's filters and the search text and returns how many rows
			' remain visible, which Header compares with the day's total.
			VisibleCount = VisitList.Update(ThisSite, ThisVisitListDay, ViewingDate, SearchText)

			' Re-assigning the source and refreshing the reused view makes the grid pick up the
			' refilled collection.
			FlexGridData.ItemsSource = ViewVisitors
			ViewVisitors.Refresh()

			' When no row matches the filters, the grid and its group panel are hidden instead of
			' showing an empty grid.
			If VisibleCount > 0 Then
				FlexGridData.Visibility = Visibility.Visible
				FlexGridGroup.Visibility = Visibility.Visible
				If FlexGridData.SelectedItems IsNot Nothing Then FlexGridData.SelectedItems.Clear()
			Else
				FlexGridData.Visibility = Visibility.Collapsed
				FlexGridGroup.Visibility = Visibility.Collapsed
			End If

			' Cleared before the notifications below so Header and ExportEnabled report the
			' finished state.
			blnLoadingGrid = False

			'Update the combo box
			FillAlertsCombo()

			FirePropertyChanged("Header")
			FirePropertyChanged("ExportEnabled")

			sw.Stop()

		Catch
			'Do nothing

		End Try

	End Sub

	''' <summary>
	''' A search only re-runs the filter on the current day's data through the timer; the data is
	''' not fetched again and the detail panel stays open.
	''' </summary>
	Private Sub VisitSearch_SearchRequested(Text As String) Handles VisitSearch.SearchRequested
		SearchText = Text
		LoadTimer.Start()
	End Sub

	Public ReadOnly Property Header As String
		Get
			If ThisSite Is Nothing Then Return ""

			' Loading text is shown while the site's lists are running, before a day is loaded, or
			' while the grid is being rebuilt.
			If ThisSite.VisitListsRunning Or ThisVisitListDay Is Nothing Or blnLoadingGrid Then
				Return DefaultTextStrings.Loading & "..."
			End If
			' For 120 visits with 45 visible the header reads the total label, 120 and "(Viewing
			' 45)"; when all 120 are visible the bracket is omitted.
			Dim intCount As Integer = ThisVisitListDay.Visits.Count
			Return DefaultTextStrings.TotalVisitors & " " & intCount.ToString &
			IIf(VisibleCount = intCount, "", " (" & DefaultTextStrings.Viewing & " " & VisibleCount.ToString & ")").ToString
		End Get
	End Property

#End Region

#Region "Controls"

	''' <summary>
	''' Rebuilds the alert filter: first an "All (n)" item with Tag 0, then one item per site alert
	''' tagged with its alert number; alerts with no visits that day stay in the list but are
	''' collapsed and are never selected.
	''' </summary>
	Private Sub FillAlertsCombo()
		Try
			blnWF = True

			' Restores the site's saved search text into the search box, but only when there is
			' some.
			If ThisSite.ShowVisitListContaining.Length > 0 Then
				VisitSearch.SearchText = ThisSite.ShowVisitListContaining
			End If

			CmboAlerts.Items.Clear()

			Dim strCountText As String = ""
			If ThisVisitListDay IsNot Nothing Then
				strCountText = " (" & ThisVisitListDay.Visits.Count.ToString & ")"
			End If
			Dim cbi As New ComboBoxItem With {
				.Content = DefaultTextStrings.All & strCountText,
				.Tag = 0
			}
			CmboAlerts.Items.Add(cbi)
			' Tag 0 stands for no alert filter.
			If ThisSite.ShowVisitListOfAlertNo = 0 Then cbi.IsSelected = True

			For Each objAlert As clsAlertItem In ThisSite.Alerts

				'Get the number of visitors for this alert if needed
				Dim intCount As Integer
				If ThisVisitListDay IsNot Nothing Then
					intCount = ThisVisitListDay.CountForAlertType(objAlert.AlertNo)
				Else
					intCount = 0
				End If

				'Add the items even if empty
				cbi = New ComboBoxItem
				strCountText = ""
				If intCount > 0 Then
					strCountText = " (" & intCount.ToString & ")"
				End If
				cbi.Content = objAlert.Name & strCountText
				cbi.Tag = objAlert.AlertNo
				If intCount > 0 Then
					If ThisSite.ShowVisitListOfAlertNo = objAlert.AlertNo Then cbi.IsSelected = True
					cbi.Visibility = Visibility.Visible
				Else
					cbi.Visibility = Visibility.Collapsed
				End If
				CmboAlerts.Items.Add(cbi)
			Next

			blnWF = False

		Catch
			SystemError("VisitListControl.FillAlertsCombo", "")
		End Try
	End Sub

	''' <summary>
	''' Only user changes count here; the chosen Tag becomes the site's alert filter, and the list
	''' reloads only if it differs from the current one.
	''' </summary>
	Private Sub CmboAlerts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmboAlerts.SelectionChanged
		Try
			If blnWF = False Then
				Dim cbi As ComboBoxItem = CType(CmboAlerts.SelectedItem, ComboBoxItem)
				If cbi Is Nothing Then Return

				If ThisSite.ShowVisitListOfAlertNo <> CInt(cbi.Tag) Then
					ThisSite.ShowVisitListOfAlertNo = CInt(cbi.Tag)
					UpdateVisitListView()
				End If
			End If

		Catch
			'Do nothing
		End Try
	End Sub
#End Region

#Region "Visitor Detail"
	Private Sub FlexGridData_SelectedItemChanged(sender As Object, e As EventArgs) Handles FlexGridData.SelectedItemChanged

		Try
			Dim ThisRow As clsPreviousVisitListView = CType(FlexGridData.SelectedItem, clsPreviousVisitListView)
			' Re-selecting the visit already shown does nothing; CloseVisitDetail clears
			' SelectedVisit, so the same visit can be opened again after a reload.
			If ThisRow Is Nothing OrElse ThisRow.Visit Is SelectedVisit Then Return
			SelectedVisit = ThisRow.Visit

			VisitorClicked()

		Catch
			'Do nothing
		End Try

	End Sub

	Private Sub VisitorClicked()
		Try

			If SelectedVisit Is Nothing Then Return

			' Detail that is already fetched is shown at once; otherwise it is only requested
			' through WhosOn, and the panel is not shown from here.
			If SelectedVisit.VisitDetailUpdated Then
				UpdateVisitorDetail(SelectedVisit)
			Else
				WhosOn.GetVisitDetailForVisitList(ThisSite, SelectedVisit)
			End If

		Catch
			SystemError("VisitListControl.VisitorClicked", "")
		End Try

	End Sub

	''' <summary>
	''' Passes the server, this control and the visit to the detail view, fills it, and then shows
	''' the panel through the VisitDetailVisibility binding.
	''' </summary>
	Public Sub UpdateVisitorDetail(ThisVisit As clsVisitList)
		Try
			VisitDetailView.WhosOn = WhosOn
			VisitDetailView.VisitListView = Me
			VisitDetailView.ThisVisit = ThisVisit
			VisitDetailView.FillVisitDetail()

			VisitDetailVisible = True

			FirePropertyChanged("VisitDetailVisibility")

		Catch
			SystemError("SiteControl.UpdateVisitorDetail", "")
		End Try
	End Sub

	Public Sub CloseVisitDetail()
		On Error Resume Next

		VisitDetailVisible = False
		SelectedVisit = Nothing
		' Also closes the detail view's invite popup.
		If VisitDetailView IsNot Nothing Then VisitDetailView.PopupInvite.IsOpen = False
		FirePropertyChanged("VisitDetailVisibility")

	End Sub
#End Region

#Region "Export"

	Private Sub btnExport_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnExport.Click
		Export()
	End Sub

	''' <summary>
	''' The workbook layout is a merged heading in row 0, column titles in row 2 and one visit per
	''' row from row 3, written in reverse order of the day's Visits list.
	''' </summary>
	Private Sub Export()
		Try

			'Find out the user path to save
			Dim openFileDialog As New SaveFileDialog
			' The default name joins the localized title, the site's DomainForFile and the viewing
			' date as yyyy-MM-dd.
			Dim strFilename As String = TextString("lblTabSitePreviousVisits", "Previous Visits", "", "", "") &
			  "_" & ThisSite.DomainForFile & "_" & ViewingDate.ToString("yyyy-MM-dd") & ".xlsx"
			openFileDialog.Filter = "Excel File (*.xlsx)|*.xlsx"
			openFileDialog.FileName = strFilename
			' A cancelled dialog ends the export without writing anything.
			If openFileDialog.ShowDialog().GetValueOrDefault = False Then Return

			strFilename = openFileDialog.FileName
			If strFilename.Length = 0 Then Return

			SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
			Dim exPrevVis As New ExcelFile
			Dim wsPrevVis As ExcelWorksheet = exPrevVis.Worksheets.Add(TextString("lblTabSitePreviousVisits", "Previous Visits", "", "", ""))

			Dim strHeading As String = TextString("lblTabSitePreviousVisits", "Previous Visits", "", "", "") &
			 " " & ThisSite.SiteName & " (" & ThisSite.Domain & ") " & ViewingDate.ToLongDateString
			wsPrevVis.Cells(0, 0).Value = strHeading
			wsPrevVis.Cells(0, 0).Style.Font.Weight = ExcelFont.BoldWeight
			wsPrevVis.Cells(0, 0).Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
			' Merges row 0 from column 0 to column 22 so the heading spans the table.
			wsPrevVis.Cells.GetSubrangeAbsolute(0, 0, 0, 22).Merged = True

			AddCol(wsPrevVis, 0, TextString("txtNumber", "No.", "", "", ""), 5, 1)
			AddCol(wsPrevVis, 1, TextString("lblVisit", "Visit", "", "", ""), 5, 1)
			AddCol(wsPrevVis, 2, TextString("txtDate", "Date", "", "", ""), 20, 2)
			AddCol(wsPrevVis, 3, TextString("txtTime", "Time", "", "", ""), 9, 2)
			AddCol(wsPrevVis, 4, TextString("txtSeconds", "Seconds", "", "", ""), 8, 1)
			AddCol(wsPrevVis, 5, TextString("txtViews", "Views", "", "", ""), 6, 1)
			AddCol(wsPrevVis, 6, TextString("lblFirstPage", "First Page", "", "", ""), 20)
			AddCol(wsPrevVis, 7, TextString("lblDNS", "DNS", "", "", ""), 30)
			AddCol(wsPrevVis, 8, TextString("lblBrowser", "Browser", "", "", ""), 15)
			AddCol(wsPrevVis, 9, TextString("lblOperatingSystem", "Operating System", "", "", ""), 16)
			AddCol(wsPrevVis, 10, TextString("lblReferrer", "Referrer", "", "", ""), 30)
			AddCol(wsPrevVis, 11, TextString("lblEntryAlert", "Entry Alert", "", "", ""), 30)
			AddCol(wsPrevVis, 12, TextString("lblProspect", "Prospect", "", "", ""), 8, 2)
			AddCol(wsPrevVis, 13, TextString("lblProspectType", "Prospect Type", "", "", ""), 20)
			AddCol(wsPrevVis, 14, TextString("lblInvited", "Invited", "", "", ""), 9, 2)
			AddCol(wsPrevVis, 15, TextString("lblChatted", "Chatted", "", "", ""), 9, 2)
			AddCol(wsPrevVis, 16, TextString("lblCustomer", "Customer", "", "", ""), 9, 2)
			AddCol(wsPrevVis, 17, TextString("lblSpider", "Spider", "", "", ""), 9, 2)
			AddCol(wsPrevVis, 18, TextString("lblContactName", "Contact Name", "", "", ""), 30)
			AddCol(wsPrevVis, 19, TextString("lblCompanyName", "Company Name", "", "", ""), 30)
			AddCol(wsPrevVis, 20, TextString("lblEmailAddress", "Email Address", "", "", ""), 30)
			AddCol(wsPrevVis, 21, TextString("lblCountry", "Country", "", "", ""), 30)
			AddCol(wsPrevVis, 22, TextString("lblLocation", "Location", "", "", ""), 30)
			AddCol(wsPrevVis, 23, TextString("lblOrganization", "Organization", "", "", ""), 30)

			' Row 1 stays empty and row 2 holds the titles written by AddCol.
			Dim intExcelRow As Integer = 3
			For intRow As Integer = ThisVisitListDay.Visits.Count - 1 To 0 Step -1

				Dim vl As clsVisitList = ThisVisitListDay.Visits(intRow)
				wsPrevVis.Cells(intExcelRow, 0).Value = vl.Number
				wsPrevVis.Cells(intExcelRow, 1).Value = vl.VisitNumber
				wsPrevVis.Cells(intExcelRow, 2).Value = vl.VisitDate
				' Column 2 gets the full date value and column 3 the time as 24-hour text.
				wsPrevVis.Cells(intExcelRow, 3).Value = vl.VisitDate.ToString("HH:mm:ss")
				wsPrevVis.Cells(intExcelRow, 4).Value = vl.SecondsOnSite
				wsPrevVis.Cells(intExcelRow, 5).Value = vl.PagesSeen
				wsPrevVis.Cells(intExcelRow, 6).Value = vl.FirstPage

				wsPrevVis.Cells(intExcelRow, 7).Value = vl.DNSOrIP

				wsPrevVis.Cells(intExcelRow, 8).Value = vl.Browser
				wsPrevVis.Cells(intExcelRow, 9).Value = vl.OperatingSystem
				' The referrer is written with its query appended; only a referrer containing a
				' dot also becomes a blue, underlined external link, built from the escaped
				' referrer plus the query left as it is.
				If vl.Referrer.Length > 0 Then
					wsPrevVis.Cells(intExcelRow, 10).Value = vl.Referrer & IIf(vl.ReferrerQuery.Length > 0, vl.ReferrerQuery, "").ToString
					If vl.Referrer.Contains(".") Then
						wsPrevVis.Cells(intExcelRow, 10).Hyperlink.IsExternal = True
						wsPrevVis.Cells(intExcelRow, 10).Hyperlink.Location = Uri.EscapeUriString(vl.Referrer) &
						   IIf(vl.ReferrerQuery.Length > 0, vl.ReferrerQuery, "").ToString
						wsPrevVis.Cells(intExcelRow, 10).Style.Font.UnderlineStyle = UnderlineStyle.Single
						wsPrevVis.Cells(intExcelRow, 10).Style.Font.Color = SpreadsheetColor.FromName(ColorName.Blue)
					End If
				End If

				' The alert description is looked up only for alert numbers above 0, and the
				' prospect type heading only for prospects; other cells get an empty string.
				wsPrevVis.Cells(intExcelRow, 11).Value = IIf(vl.AlertNo > 0, ThisSite.AlertDescription(vl.AlertNo), "")
				wsPrevVis.Cells(intExcelRow, 12).Value = vl.IsProspect
				wsPrevVis.Cells(intExcelRow, 13).Value = IIf(vl.IsProspect, ThisSite.ProspectTypeHeadings(vl.ProspectTypes), "")

				wsPrevVis.Cells(intExcelRow, 14).Value = vl.IsInvited
				wsPrevVis.Cells(intExcelRow, 15).Value = vl.IsChatted
				wsPrevVis.Cells(intExcelRow, 16).Value = vl.IsCustomer
				wsPrevVis.Cells(intExcelRow, 17).Value = vl.IsSpider

				wsPrevVis.Cells(intExcelRow, 18).Value = vl.ContactName
				wsPrevVis.Cells(intExcelRow, 19).Value = vl.ContactCompany
				wsPrevVis.Cells(intExcelRow, 20).Value = vl.ContactEmail
				wsPrevVis.Cells(intExcelRow, 21).Value = vl.Country
				wsPrevVis.Cells(intExcelRow, 22).Value = vl.Region
				wsPrevVis.Cells(intExcelRow, 23).Value = vl.Organization

				intExcelRow += 1
			Next

			exPrevVis.Save(strFilename)

			Try
				' Opens the saved file with its default program; a failure here is ignored because
				' the file is already saved.
				Process.Start(strFilename)
			Catch
				'Fine, oh well
			End Try
		Catch
			SystemError("VisitListControl.Export", "")
		End Try

	End Sub

	''' <summary>
	''' Writes a bold title into row 2 and sets the column width by scaling Width by 255, so 20
	''' becomes 5100; Align 1 right-aligns the column, 2 centres it, and 0 or any other value leaves
	''' the default.
	''' </summary>
	Private Sub AddCol(Ws As ExcelWorksheet, Col As Integer, Header As String, Width As Integer, Optional Align As Integer = 0)
		Try
			Ws.Cells(2, Col).Value = Header
			Ws.Columns(Col).Width = Width * 255
			Ws.Cells(2, Col).Style.Font.Weight = ExcelFont.BoldWeight
			Select Case Align
				Case 1
					Ws.Columns(Col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
				Case 2
					Ws.Columns(Col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Center
			End Select
		Catch
			SystemError("VisitListControl.AddCol", "")
		End Try
	End Sub

#End Region

End Class
