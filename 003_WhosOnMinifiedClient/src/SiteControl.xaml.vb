' Runs one site's tab in the client as a user control. It shows day and month traffic and chat
' gauges, a filterable list or grid of previous chats with a detail pane, and a chat search with
' its own list and pane. It also covers visit lists, reports, a chart and Excel export. The owner
' sets WhosOn and ThisSite, then calls FillSite and the public Update methods; requests go out
' through WhosOn, and those methods redisplay what is stored on ThisSite. ViewingDate is the
' shared state read by the gauges, the previous chats, the visit list and the chart, and
' ViewingDateUpdated reloads each part after it changes. ThisSite also holds the selected chat
' keys, the grid-or-card preferences and the running flags that gate the date buttons, while the
' control is its own DataContext so its read-only properties feed the XAML through
' FirePropertyChanged.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports C1.WPF.FlexGrid
Imports GemBox
Imports System.Windows.Threading
Imports WhosOnClientCore
Imports System.Windows.Documents
Imports GemBox.Spreadsheet

''' <summary>
''' The control implements INotifyPropertyChanged itself because the XAML binds to its own
''' properties rather than to a separate view model.
''' </summary>
Public Class SiteControl : Implements INotifyPropertyChanged


    ''' <summary>
    ''' Raised only through FirePropertyChanged; since the control is its own DataContext, raising
    ''' it with a property name makes the XAML re-read that property.
    ''' </summary>
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Server connection used for every request this control sends: previous chats, chat detail,
    ''' search, visit lists and day summary. The owner must set it and ThisSite before FillSite or
    ''' any Update method, because most methods use both without checking.
    ''' </summary>
    Public WhosOn As clsServer
    ''' <summary>
    ''' The site being shown. Besides its data it carries view state this control reads and writes:
    ''' the selected previous-chat and search-chat keys, the two grid-view preferences, and the
    ''' running flags for searches and visit-list loads.
    ''' </summary>
    Public ThisSite As clsSite

    ''' <summary>
    ''' Day whose stats, previous chats, visit list and chart are shown. It starts at the local date
    ''' and is moved one day at a time by the Previous and Next buttons.
    ''' </summary>
    Property ViewingDate As Date = Now.Date

    ''' <summary>
    ''' True while the previous-chat detail pane is open. XAML sees it as PreviousChatVisibility,
    ''' and UpdatePreviousChat uses it to decide whether an incoming chat may replace the one on
    ''' display; the search flag below plays the same part for the search pane.
    ''' </summary>
    Public PreviousChatVisible As Boolean
    Public PreviousChatSearchVisible As Boolean
    ''' <summary>
    ''' Kept in step with the search box by txtSearch_TextChanged and passed to the server by
    ''' DoChatSearch.
    ''' </summary>
    Public ChatSearchTerm As String = ""

    ''' <summary>
    ''' Toggled by btnChart_Click and cleared by CloseChart; while it is True, every UpdateStats
    ''' also redraws the chart.
    ''' </summary>
    Public ChartVisible As Boolean
    Public ChartView As SiteControlChart
    Public ReportsView As SiteControlReports

    ''' <summary>
    ''' Live visitor list for the Visits tab. The constructor places it in its content host, and
    ''' UpdateVisitorsView wires it to the server and site.
    ''' </summary>
    Public VisitListCurrent As New VisitListCurrentControl

    ''' <summary>
    ''' Totals for ViewingDate, read in FillSite and UpdatePreviousChatsView. While it is Nothing,
    ''' UpdateStats and UpdateChatStats return without touching the gauges.
    ''' </summary>
    Private MyTotals As clsDayTotals

    ' Stats displays
    Private ReadOnly NewVisitors As New CircleProgressControl
    ''' <summary>
    ''' These gauges are created once and reused. FillSite clears their panels before adding them
    ''' back, because a WPF element cannot be added to a panel that already holds it.
    ''' </summary>
    Private ReadOnly TotalVisitors As New CircleProgressControl
    Private ReadOnly PageViews As New CircleProgressControl
    Private ReadOnly Prospects As New CircleProgressControl
    Private ReadOnly Chats As New CircleProgressControl
    Private ReadOnly ChatsMissed As New CircleProgressControl
    Private ReadOnly ChatsWaitTime As New CircleProgressControl
    Private ReadOnly ChatsSentiment As New CircleProgressControl

    ' Visit List
    Private ReadOnly VisitList As New VisitListControl

    ' Month Stats Displays
    Private ReadOnly MonthNewVisitors As New CircleProgressControl
    ''' <summary>
    ''' Month gauges compare this month so far with the previous month up to the same day, as worked
    ''' through in the month section of UpdateStats.
    ''' </summary>
    Private ReadOnly MonthTotalVisitors As New CircleProgressControl
    Private ReadOnly MonthProspects As New CircleProgressControl
    Private ReadOnly MonthChats As New CircleProgressControl

    ''' <summary>
    ''' Created on first need in FillSite, and only for admins whose site has no tracking code
    ''' embedded.
    ''' </summary>
    Private TrackingCode As SiteTrackingCodeControl

    ''' <summary>
    ''' Zero-based weekday index into ThisSite.TotalsWeekDays, with Sunday as 0, while Day holds the
    ''' matching short weekday name for the gauge footers. Both are set in FillSite, so UpdateStats
    ''' depends on FillSite having run for the current ViewingDate.
    ''' </summary>
    Private DayNo As Integer
    Private Day As String = ""

    ' Previous Chats
    Private ReadOnly PreviousChatView As New PreviousChatControl
    ''' <summary>
    ''' Filtered rows for the Previous Chats tab, created by the first UpdatePreviousChatsView. The
    ''' Selected fields below hold the current filter choices; an empty string means no filter, and
    ''' each combo handler turns the "all" item's tag into that empty value.
    ''' </summary>
    Private PreviousChats As colPreviousChatsListView
    Private PreviousChatsTagTotals As colPreviousChatTags
    Private PreviousChatsSelectedOperator As String = ""
    Private PreviousChatsSelectedDepartment As String = ""
    Private PreviousChatsSelectedName As String = ""
    Private PreviousChatsSelectedRating As String = ""
    Private PreviousChatsSelectedSentiment As String = ""
    ''' <summary>
    ''' Found in the list's visual tree by GetScrollViewer and then cached. While it is still
    ''' Nothing, each fill searches for it again.
    ''' </summary>
    Private PreviousChatsScrollViewer As ScrollViewer

    ' Searched Chats
    Private ReadOnly SearchedChatView As New PreviousChatControl
    ''' <summary>
    ''' Rows for the chat search tab, created by the first UpdateChatSearchView; DoChatSearch clears
    ''' them before each new search.
    ''' </summary>
    Private SearchedChats As colPreviousChatsListView
    Private SearchedChatsScollViewer As ScrollViewer

    ''' <summary>
    ''' Visitor wrapper handed to whichever detail view was last switched to a new chat.
    ''' UpdatePreviousChat and UpdateSearchedChat both overwrite it.
    ''' </summary>
    Private PreviousChatChattingVisitor As clsChattingVisitor

    ''' <summary>
    ''' Default collection views over the two row collections, grouped on GroupHeading and sorted on
    ''' GroupSort. The card list and the FlexGrid bind to the same view, but never at the same time.
    ''' </summary>
    Private ViewPreviousChats As CollectionView
    Private ViewSearchedChats As CollectionView

    Private AnyChannelChats As Boolean

    ''' <summary>
    ''' Debounce timer for the gauges. StatsRefresh starts it only when it is not already running,
    ''' and its tick stops it before UpdateStats, so a burst of updates within five seconds causes
    ''' one redraw.
    ''' </summary>
    Private ReadOnly RefreshStatsTimer As DispatcherTimer
    ''' <summary>
    ''' Asks for a fresh day summary two minutes after FillSite shows today. Its tick stops it, so
    ''' it fires once per FillSite.
    ''' </summary>
    Private ReadOnly GetTodaysStatsTimer As DispatcherTimer
    ''' <summary>
    ''' Runs once 250 ms after SetSearchedChatsGridView binds the search grid; its tick sizes the
    ''' columns and reveals the grid.
    ''' </summary>
    Private ReadOnly ResizeColTimer As DispatcherTimer

    ''' <summary>
    ''' Never changes from True, so MoreDetailVisibility always returns Visible.
    ''' </summary>
    Private ReadOnly DetailVisible As Boolean = True

    ''' <summary>
    ''' Set while UpdatePreviousChatsView or UpdateChatSearchView rebuild their lists. Clearing and
    ''' refilling combo items raises SelectionChanged, and without this flag the filter handlers
    ''' would call back into UpdatePreviousChatsView while it is still running.
    ''' </summary>
    Private WhileFilling As Boolean

    ''' <summary>
    ''' Last tab index acted on; Tabs_SelectionChanged compares against it so that only real tab
    ''' changes load data.
    ''' </summary>
    Private intCurrentTab As Integer

    ''' <summary>
    ''' Builds the fixed parts of the control: itself as DataContext, three stopped timers with
    ''' their handlers, the detail and visit-list children in their hosts, default search dates, and
    ''' the same setup on both FlexGrids. On Error Resume Next lets construction continue past any
    ''' failing step.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        On Error Resume Next
        InitializeComponent()

        ' The XAML binds to this control's own properties, such as SiteName, ViewDate and the
        ' visibility properties.
        DataContext = Me

        ' Add any initialization after the InitializeComponent() call.

        ListPreviousChats.DataContext = PreviousChats

        RefreshStatsTimer = New DispatcherTimer
        RefreshStatsTimer.Interval = TimeSpan.FromSeconds(5)
        RefreshStatsTimer.Stop()

        GetTodaysStatsTimer = New DispatcherTimer
        GetTodaysStatsTimer.Interval = TimeSpan.FromMinutes(2)
        GetTodaysStatsTimer.Stop()

        ResizeColTimer = New DispatcherTimer
        ResizeColTimer.Interval = TimeSpan.FromMilliseconds(250)
        ResizeColTimer.Stop()

        AddHandler RefreshStatsTimer.Tick, AddressOf RefreshStatsTimer_Tick
        AddHandler GetTodaysStatsTimer.Tick, AddressOf GetsTodaysStatsTimer_Tick
        AddHandler ResizeColTimer.Tick, AddressOf ResizeColTimer_Tick

        ' Marks the second detail view as the one for search results; both detail views are the
        ' same control type.
        SearchedChatView.FromSearch = True

        ContentPreviousChat.Content = PreviousChatView
        ContentChatSearch.Content = SearchedChatView

        ContentVisitList.Content = VisitList
        ContentVisitorsList.Content = VisitListCurrent

        ' Both search pickers start on the local today, and the end picker cannot be moved past
        ' it.
        txtSearchDate.SelectedDate = Now.Date
        txtSearchEndDate.SelectedDate = Now.Date

        txtSearchEndDate.DisplayDateEnd = Now.Date

        ' Both grids drop their row headers, allow only column drag and resize, and use a 28-unit
        ' header row. They also share a cell factory and group header converter so the two tabs
        ' look alike.
        With FlexGridPreviousChats
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()
            .AllowDragging = C1.WPF.FlexGrid.AllowDragging.Columns
            .AllowResizing = AllowResizing.Columns
            .ColumnHeaders.Rows(0).Height = 28
            .CellFactory = New clsFlexGridCellFactory
            .GroupHeaderConverter = New clsFlexGridGroupHeaderConverter

        End With

        With FlexGridChatSearch
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()
            .AllowDragging = C1.WPF.FlexGrid.AllowDragging.Columns
            .AllowResizing = AllowResizing.Columns
            .ColumnHeaders.Rows(0).Height = 28
            .CellFactory = New clsFlexGridCellFactory
            .GroupHeaderConverter = New clsFlexGridGroupHeaderConverter

        End With

        ' The day picker opened by btnSelectDate cannot go beyond today either.
        dtSiteReportDate.DisplayDateEnd = Now.Date

    End Sub

    ReadOnly Property MoreDetailVisibility As Visibility
        Get
            If DetailVisible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handles a deleted chat by removing its row from whichever list exists and clearing any
    ''' selection key that points to it, so a later row with that key is treated as a new selection.
    ''' On Error Resume Next means a missing site ends the work partway without an error.
    ''' </summary>
    Public Sub UpdateChatDeleted(ChatUID As String)

        On Error Resume Next

        If PreviousChats IsNot Nothing Then

            PreviousChats.DeleteChat(ChatUID)

        End If

        If SearchedChats IsNot Nothing Then

            SearchedChats.DeleteChat(ChatUID)

        End If

        If ThisSite.PreviousChatSelectedChatUID = ChatUID Then

            ThisSite.PreviousChatSelectedChatUID = ""

        End If

        If ThisSite.ChatSearchSelectedChatUID = ChatUID Then

            ThisSite.ChatSearchSelectedChatUID = ""

        End If

    End Sub

    ''' <summary>
    ''' Connects the live visitor list to this server and site. The site is reassigned only when it
    ''' is a different object, so repeated calls for the same site leave the list untouched.
    ''' </summary>
    Public Sub UpdateVisitorsView()

        Try

            If VisitListCurrent.WhosOn Is Nothing Then

                VisitListCurrent.WhosOn = WhosOn

            End If

            ' Reference comparison: the list is only retargeted when ThisSite is a different
            ' instance.
            If Not VisitListCurrent.ThisSite Is ThisSite Then

                VisitListCurrent.ThisSite = ThisSite

            End If

        Catch ex As Exception

            SystemError("SiteControl.UpdateVisitorsView", "")

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the Previous Chats tab for ViewingDate from data already held in
    ''' ThisSite.PreviousChats. It creates the rows and grouped view on first use, recounts tags and
    ''' redraws the tag checkboxes, and refills the five filter combos with the current choices
    ''' kept. It then pushes the filters into the rows, chooses card or grid view and refreshes the
    ''' chat gauges. Nothing is fetched here, which is GetPreviousChats' job, and on failure
    ''' WhileFilling is reset so the combos are not left muted.
    ''' </summary>
    Public Sub UpdatePreviousChatsView()

        Try

            WhileFilling = True

            Dim OperatorNames As List(Of clsPreviousChatNameAndCount)
            Dim DepartmentNames As List(Of clsPreviousChatNameAndCount)
            Dim VisitorNames As List(Of clsPreviousChatNameAndCount)
            Dim Ratings As List(Of clsPreviousChatNameAndCount)
            Dim Sentiments As List(Of clsPreviousChatNameAndCount)

            ' First call only: the collection and its grouping and sort are set up once and reused
            ' for every later date and filter.
            If PreviousChats Is Nothing Then

                PreviousChats = New colPreviousChatsListView

                ' This default view is the one bound to both the card list and the FlexGrid, so
                ' the grouping and sort added here apply to both.
                ViewPreviousChats = CollectionViewSource.GetDefaultView(PreviousChats)

                Dim GroupDescription As New PropertyGroupDescription("GroupHeading")

                ViewPreviousChats.GroupDescriptions.Add(GroupDescription)

                Dim NewSort As New SortDescription("GroupSort", ListSortDirection.Ascending)

                ViewPreviousChats.SortDescriptions.Add(NewSort)


            End If

            ' Tag totals are created once and recounted on each fill below.
            If PreviousChatsTagTotals Is Nothing Then

                PreviousChatsTagTotals = New colPreviousChatTags

            End If

            ' If this day has lots of chats, default to data grid view

            If ThisSite.PreviousChats.CountForDate(ViewingDate) > 100 Then

                ' More than 100 chats on the day turns grid view on. This only ever switches the
                ' preference on, so it stays on for later, quieter days until the user toggles it
                ' off.
                ThisSite.PreviousChatsGridView = True

            End If

            ' Users without report rights see only their own chats, so the visitor name, rating
            ' and sentiment lists are counted for their name alone. Operator and department lists
            ' are built for everyone, but their combos are hidden further down.
            Dim ForUserName As String = ""

            If Not MyConnectedUser.Rights.CanViewReports Then

                ForUserName = MyConnectedUser.MyName

            End If

            OperatorNames = ThisSite.PreviousChats.OperatorNames(ViewingDate)
            DepartmentNames = ThisSite.PreviousChats.DepartmentNames(ViewingDate)
            VisitorNames = ThisSite.PreviousChats.VisitorNames(ViewingDate, ForUserName)
            Ratings = ThisSite.PreviousChats.Ratings(ViewingDate, ForUserName)
            Sentiments = ThisSite.PreviousChats.Sentiments(ViewingDate, ForUserName)

            ' Tags are recounted for the date before AddTagButtons draws checkboxes from the
            ' totals.
            PreviousChatsTagTotals.Update(ThisSite.PreviousChats, ViewingDate)

            AddTagButtons()

            Dim NewItem As ComboBoxItem

            ' Each combo is cleared and starts with a pre-selected "all" item. A later item whose
            ' text matches the stored choice is then selected, and because a combo keeps a single
            ' selection it replaces "all"; with no stored choice "all" stays selected.
            CmboShowChatsOperator.Items.Clear()

            NewItem = New ComboBoxItem

            NewItem.Content = TextString("lblOperatorsAll", "All Operators")

            NewItem.Tag = "all"
            NewItem.IsSelected = True

            CmboShowChatsOperator.Items.Add(NewItem)

            CmboShowChatsDept.Items.Clear()

            NewItem = New ComboBoxItem

            NewItem.Content = TextString("lblDepartmentsAll", "All Departments and Skills")

            NewItem.Tag = "all"
            NewItem.IsSelected = True

            CmboShowChatsDept.Items.Add(NewItem)

            CmboShowChatsName.Items.Clear()

            NewItem = New ComboBoxItem

            NewItem.Content = TextString("lblVisitorNamesAll", "All Visitor Names")

            NewItem.Tag = "all"
            NewItem.IsSelected = True

            CmboShowChatsName.Items.Add(NewItem)

            ' Ratings
            CmboShowChatsRating.Items.Clear()

            NewItem = New ComboBoxItem

            NewItem.FontFamily = MyTheme.SymbolFontFamilyLight
            NewItem.Content = TextString("txtAll", "All")

            NewItem.Tag = "all"
            NewItem.IsSelected = True

            CmboShowChatsRating.Items.Add(NewItem)

            ' SentimentScore
            CmboShowChatsSentiment.Items.Clear()

            NewItem = New ComboBoxItem

            NewItem.FontFamily = MyTheme.ChatFontFamily
            NewItem.Content = TextString("lblAllSentiment", "All Sentiment")

            NewItem.Tag = "all"
            NewItem.IsSelected = True

            CmboShowChatsSentiment.Items.Add(NewItem)

            ' Items show the name with its statistics but are tagged with the plain name, which is
            ' what the filter and the stored choice are compared with.
            For Each ThisVisitor In VisitorNames

                NewItem = New ComboBoxItem
                NewItem.Content = ThisVisitor.TextWithStats
                NewItem.Tag = ThisVisitor.Text

                If ThisVisitor.Text = PreviousChatsSelectedName Then

                    NewItem.IsSelected = True

                End If

                CmboShowChatsName.Items.Add(NewItem)

            Next

            For Each ThisOperator In OperatorNames

                NewItem = New ComboBoxItem
                NewItem.Content = ThisOperator.TextWithStats
                NewItem.Tag = ThisOperator.Text

                If ThisOperator.Text = PreviousChatsSelectedOperator Then

                    NewItem.IsSelected = True

                End If

                CmboShowChatsOperator.Items.Add(NewItem)

            Next

            For Each ThisDepartment In DepartmentNames

                NewItem = New ComboBoxItem
                NewItem.Content = ThisDepartment.TextWithStats
                NewItem.Tag = ThisDepartment.Text

                If ThisDepartment.Text = PreviousChatsSelectedDepartment Then

                    NewItem.IsSelected = True

                End If

                CmboShowChatsDept.Items.Add(NewItem)

            Next

            ' Sort options for ratings

            Dim ChatsWithNoRating As ComboBoxItem = Nothing

            ' Each rating other than "0" gets a symbol-font item built by MyTheme.RatingText. The
            ' "0" entry becomes a None item that is held back and added after the loop, so it
            ' always comes last whatever order Ratings has.
            For Each ThisRating In Ratings

                If ThisRating.Text <> "0" Then

                    NewItem = New ComboBoxItem
                    NewItem.FontFamily = MyTheme.SymbolFontFamilyLight
                    NewItem.Content = MyTheme.RatingText(ThisRating.Text)
                    NewItem.Foreground = MyTheme.RatingBrush
                    NewItem.Tag = ThisRating.Text
                    NewItem.ToolTip = ThisRating.JustStats

                    ' The length test stops an empty stored rating, meaning no filter, from
                    ' matching; only a real stored value re-selects its item.
                    If ThisRating.Text = PreviousChatsSelectedRating And PreviousChatsSelectedRating.Length > 0 Then

                        NewItem.IsSelected = True

                    End If

                    CmboShowChatsRating.Items.Add(NewItem)

                Else

                    ChatsWithNoRating = New ComboBoxItem
                    ChatsWithNoRating.FontFamily = MyTheme.ChatFontFamily
                    ChatsWithNoRating.Content = TextString("txtNone", "None")
                    ChatsWithNoRating.Tag = "0"
                    ChatsWithNoRating.ToolTip = ThisRating.JustStats

                    If ThisRating.Text = PreviousChatsSelectedRating And PreviousChatsSelectedRating.Length > 0 Then

                        ChatsWithNoRating.IsSelected = True

                    End If

                End If

            Next

            ' None is added last, below every real rating.
            If ChatsWithNoRating IsNot Nothing Then

                CmboShowChatsRating.Items.Add(ChatsWithNoRating)

            End If

            ' Sort options for SentimentScore

            Dim ChatsWithNoSentiment As ComboBoxItem = Nothing

            ' Sentiment items are collected by category and added after the loop in a fixed order:
            ' positive, negative, neutral, then not scored. Any text other than None, Neutral or
            ' Positive falls into the negative slot, and if several such texts occur only the last
            ' one's item is kept.
            Dim ChatsWithPositiveSentiment As ComboBoxItem = Nothing
            Dim ChatsWithNeutralSentiment As ComboBoxItem = Nothing
            Dim ChatsWithNegativeSentiment As ComboBoxItem = Nothing

            For Each ThisSentiment In Sentiments

                Select Case ThisSentiment.Text

                    Case "None"

                        ChatsWithNoSentiment = New ComboBoxItem
                        ChatsWithNoSentiment.FontFamily = MyTheme.ChatFontFamily
                        ChatsWithNoSentiment.Content = TextString("lblNoSentiment", "Not Scored")
                        ChatsWithNoSentiment.Tag = ThisSentiment.Text
                        ChatsWithNoSentiment.ToolTip = ThisSentiment.JustStats

                        If ThisSentiment.Text = PreviousChatsSelectedSentiment And PreviousChatsSelectedSentiment.Length > 0 Then

                            ChatsWithNoSentiment.IsSelected = True

                        End If

                    Case "Neutral"

                        ChatsWithNeutralSentiment = New ComboBoxItem
                        ChatsWithNeutralSentiment.FontFamily = MyTheme.SymbolFontFamilyLight
                        ChatsWithNeutralSentiment.Content = ChrW(Convert.ToInt32("f11a", 16))
                        ChatsWithNeutralSentiment.Tag = ThisSentiment.Text
                        ChatsWithNeutralSentiment.ToolTip = ThisSentiment.JustStats
                        ChatsWithNeutralSentiment.Foreground = MyTheme.SentimentPositiveBrush

                        If ThisSentiment.Text = PreviousChatsSelectedSentiment And PreviousChatsSelectedSentiment.Length > 0 Then

                            ChatsWithNeutralSentiment.IsSelected = True

                        End If

                    Case "Positive"

                        ChatsWithPositiveSentiment = New ComboBoxItem
                        ChatsWithPositiveSentiment.FontFamily = MyTheme.SymbolFontFamilyLight
                        ChatsWithPositiveSentiment.Content = ChrW(Convert.ToInt32("f118", 16))
                        ChatsWithPositiveSentiment.Tag = ThisSentiment.Text
                        ChatsWithPositiveSentiment.ToolTip = ThisSentiment.JustStats
                        ChatsWithPositiveSentiment.Foreground = MyTheme.SentimentPositiveBrush

                        If ThisSentiment.Text = PreviousChatsSelectedSentiment And PreviousChatsSelectedSentiment.Length > 0 Then

                            ChatsWithPositiveSentiment.IsSelected = True

                        End If

                    Case Else

                        ChatsWithNegativeSentiment = New ComboBoxItem
                        ChatsWithNegativeSentiment.FontFamily = MyTheme.SymbolFontFamilyLight
                        ChatsWithNegativeSentiment.Content = ChrW(Convert.ToInt32("f119", 16))
                        ChatsWithNegativeSentiment.Tag = ThisSentiment.Text
                        ChatsWithNegativeSentiment.ToolTip = ThisSentiment.JustStats
                        ChatsWithNegativeSentiment.Foreground = MyTheme.SentimentNegativeBrush

                        If ThisSentiment.Text = PreviousChatsSelectedSentiment And PreviousChatsSelectedSentiment.Length > 0 Then

                            ChatsWithNegativeSentiment.IsSelected = True

                        End If

                End Select

            Next

            ' The fixed add order below decides the combo order, whatever order Sentiments came
            ' in.
            If ChatsWithPositiveSentiment IsNot Nothing Then

                CmboShowChatsSentiment.Items.Add(ChatsWithPositiveSentiment)

            End If

            If ChatsWithNegativeSentiment IsNot Nothing Then

                CmboShowChatsSentiment.Items.Add(ChatsWithNegativeSentiment)

            End If

            If ChatsWithNeutralSentiment IsNot Nothing Then

                CmboShowChatsSentiment.Items.Add(ChatsWithNeutralSentiment)

            End If

            If ChatsWithNoSentiment IsNot Nothing Then

                CmboShowChatsSentiment.Items.Add(ChatsWithNoSentiment)

            End If

            ' Filters are copied onto the row collection before Update, so it builds rows for this
            ' date and choice. For users without report rights, OwnChatsOnly limits rows to their
            ' name and the operator and department combos are hidden.
            PreviousChats.ThisSite = ThisSite

            If Not MyConnectedUser.Rights.CanViewReports Then

                PreviousChats.OwnChatsOnly = True
                PreviousChats.OwnChatsName = MyConnectedUser.MyName

                CmboShowChatsOperator.Visibility = Visibility.Collapsed
                CmboShowChatsDept.Visibility = Visibility.Collapsed

            Else

                PreviousChats.OwnChatsOnly = False

            End If

            PreviousChats.ViewingDate = ViewingDate
            PreviousChats.ForOperator = PreviousChatsSelectedOperator
            PreviousChats.ForDepartment = PreviousChatsSelectedDepartment
            PreviousChats.ForVisitorName = PreviousChatsSelectedName
            PreviousChats.ForRating = PreviousChatsSelectedRating
            PreviousChats.ForSentiment = PreviousChatsSelectedSentiment
            ' The tag filter comes from the checkbox state kept in PreviousChatsTagTotals.
            PreviousChats.ForTags = PreviousChatsTagTotals.SelectedTags

            ' Rows are rebuilt from the site's chat store using every filter set above.
            PreviousChats.Update(ThisSite.PreviousChats)

            ' Binds either the card list or the grid to the shared view, following the preference
            ' that may have been switched on above.
            SetPreviousChatsGridView()

            ' The ScrollViewer only exists once the list's template has been applied, so the
            ' lookup is retried on each fill until it succeeds.
            If PreviousChatsScrollViewer Is Nothing Then

                PreviousChatsScrollViewer = GetScrollViewer(ListPreviousChats)

            End If

            ' Scrolls to the top only when no chat is selected, so an open chat keeps its row in
            ' place across refreshes.
            If ThisSite.PreviousChatSelectedChatUID.Length = 0 Then

                If ListPreviousChats.Items.Count > 0 Then

                    If PreviousChatsScrollViewer IsNot Nothing Then

                        PreviousChatsScrollViewer.ScrollToTop()

                    End If

                End If

            End If

            ' Cleared before the gauges and notifications, so later combo selections reach their
            ' handlers again.
            WhileFilling = False

            ' Totals are re-read because ViewingDate may have changed since FillSite.
            ' UpdateChatStats redraws only the chat gauges, whose on-time figures depend on the
            ' chats just loaded.
            MyTotals = ThisSite.TotalsForDate(ViewingDate)

            If MyTotals IsNot Nothing Then

                UpdateChatStats()

            End If

            ' Re-notifies the bindings that depend on the running flags and on the unread badge,
            ' since this fill may follow a finished request.
            FirePropertyChanged("PreviousChatsRunningVisibility")

            FirePropertyChanged("NextButtonEnabled")
            FirePropertyChanged("PreviousButtonEnabled")
            FirePropertyChanged("SelectDateEnabled")

            FirePropertyChanged("PreviousChatsTabUnRead")

        Catch ex As Exception

            SystemError("SiteControl.UpdatePreviousChats")
            WhileFilling = False

        End Try

    End Sub

    ''' <summary>
    ''' Redraws the tag checkboxes from PreviousChatsTagTotals. The entry with a zero-length tag,
    ''' for chats without tags, comes first with a thin separator border after it, then every tagged
    ''' entry. Each box keeps its tag string in Tag so the handlers can find the entry again, and
    ''' IsChecked is set before the handlers are attached, so drawing raises no Checked events. With
    ''' no tags counted, the panel stays empty.
    ''' </summary>
    Private Sub AddTagButtons()

        Try

            TagsStackPanel.Children.Clear()

            If PreviousChatsTagTotals.CountTags > 0 Then

                ' First pass: only the untagged entry, so it always leads the panel.
                For Each ThisTag In PreviousChatsTagTotals

                    ' First add any with no tags
                    If ThisTag.Tag.Length = 0 Then

                        Dim NewCheck As New CheckBox

                        NewCheck.Content = ThisTag.Header
                        NewCheck.Tag = ThisTag.Tag
                        NewCheck.IsChecked = ThisTag.IsSelected

                        NewCheck.Style = StandardCheckbox

                        AddHandler NewCheck.Checked, AddressOf TagChecked
                        AddHandler NewCheck.Unchecked, AddressOf TagUnChecked

                        TagsStackPanel.Children.Add(NewCheck)

                        Dim NewBorder As New Border

                        NewBorder.BorderBrush = MyTheme.SeparatorLight
                        NewBorder.Width = 1
                        NewBorder.BorderThickness = New Thickness(1)

                        TagsStackPanel.Children.Add(NewBorder)

                    End If

                Next

                ' Second pass: every real tag, in the collection's order.
                For Each ThisTag In PreviousChatsTagTotals

                    ' Then add those with tags
                    If ThisTag.Tag.Length > 0 Then

                        Dim NewCheck As New CheckBox

                        NewCheck.Content = ThisTag.Header
                        NewCheck.Tag = ThisTag.Tag
                        NewCheck.IsChecked = ThisTag.IsSelected

                        NewCheck.Style = StandardCheckbox

                        AddHandler NewCheck.Checked, AddressOf TagChecked
                        AddHandler NewCheck.Unchecked, AddressOf TagUnChecked

                        TagsStackPanel.Children.Add(NewCheck)

                    End If

                Next

            End If

        Catch ex As Exception

            SystemError("SiteControl.AddTagButtons")


        End Try

    End Sub
    ''' <summary>
    ''' Marks the tag selected and keeps the untagged choice apart from real tags. Choosing a real
    ''' tag deselects the untagged entry if it was selected, and choosing the untagged entry calls
    ''' SelectNoTags. The rows are then refiltered and the checkboxes redrawn to show the
    ''' collection's new state.
    ''' </summary>
    Private Sub TagChecked(Sender As Object, e As RoutedEventArgs)

        Try

            Dim MyCheck As CheckBox = Sender

            If MyCheck IsNot Nothing Then

                ' The checkbox's Tag string is the key into the tag totals.
                Dim MyTag As clsPreviousChatTag = PreviousChatsTagTotals.Item(MyCheck.Tag.ToString)

                If MyTag IsNot Nothing Then

                    MyTag.IsSelected = True

                    If MyTag.Tag.Length > 0 Then

                        If PreviousChatsTagTotals.NoTagSelected Then

                            PreviousChatsTagTotals.DeselectNoTags()

                        End If

                    Else

                        PreviousChatsTagTotals.SelectNoTags()

                    End If

                    PreviousChats.ForTags = PreviousChatsTagTotals.SelectedTags
                    PreviousChats.Update(ThisSite.PreviousChats)

                    AddTagButtons()

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.TagChecked")

        End Try

    End Sub

    ''' <summary>
    ''' Clears the tag's selection and refilters the rows. Unlike TagChecked it does not redraw the
    ''' checkboxes, because the box the user just unchecked already shows the change.
    ''' </summary>
    Private Sub TagUnChecked(Sender As Object, e As RoutedEventArgs)

        Try

            Dim MyCheck As CheckBox = Sender

            If MyCheck IsNot Nothing Then

                Dim MyTag As clsPreviousChatTag = PreviousChatsTagTotals.Item(MyCheck.Tag.ToString)

                If MyTag IsNot Nothing Then

                    MyTag.IsSelected = False

                    PreviousChats.ForTags = PreviousChatsTagTotals.SelectedTags
                    PreviousChats.Update(ThisSite.PreviousChats)

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.TagUnChecked")

        End Try

    End Sub

    ''' <summary>
    ''' Refreshes one chat's row in place and recounts the tags, which this chat may have changed,
    ''' then redraws the checkboxes and re-evaluates the panel's visibility. UpdatePreviousChatsView
    ''' must have created the rows and tag totals first; otherwise the call fails and is logged.
    ''' </summary>
    Public Sub UpdatePreviousChatsSingle(ThisPreviousChat As clsPreviousChat)

        Try

            PreviousChats.UpdateSingle(ThisPreviousChat)
            PreviousChatsTagTotals.Update(ThisSite.PreviousChats, ViewingDate)

            AddTagButtons()

            FirePropertyChanged("TagsVisibility")

        Catch ex As Exception

            SystemError("SiteControl.UpdatePreviousChatsSingle")

        End Try


    End Sub

    ''' <summary>
    ''' Redisplays the stored search results. It creates the rows and grouped view on first use,
    ''' switches to grid view for more than 100 results, rebuilds rows from
    ''' ThisSite.ChatSearchResults and binds card or grid. It then refreshes the header, search
    ''' button and running indicator, plus the date buttons, which stay disabled while a search
    ''' runs.
    ''' </summary>
    Public Sub UpdateChatSearchView()

        Try

            WhileFilling = True

            If SearchedChats Is Nothing Then

                SearchedChats = New colPreviousChatsListView

                ViewSearchedChats = CollectionViewSource.GetDefaultView(SearchedChats)

                Dim GroupDescription As New PropertyGroupDescription("GroupHeading")

                ViewSearchedChats.GroupDescriptions.Add(GroupDescription)

                Dim NewSort As New SortDescription("GroupSort", ListSortDirection.Ascending)

                ViewSearchedChats.SortDescriptions.Add(NewSort)

            End If

            ' If this day has lots of chats, default to data grid view

            If ThisSite.ChatSearchResults.Count > 100 Then

                ' As with previous chats, this only switches the grid preference on, never off.
                ThisSite.ChatSearchGridView = True

            End If

            SearchedChats.ThisSite = ThisSite

            ' Search rows come straight from the result list, with none of the previous-chat
            ' filters applied.
            SearchedChats.UpdateFromSearch(ThisSite.ChatSearchResults)

            SetSearchedChatsGridView()

            If SearchedChatsScollViewer Is Nothing Then

                SearchedChatsScollViewer = GetScrollViewer(ListSearchedChats)

            End If

            ' Scrolls to the top only when no search result is selected, so an open result keeps
            ' its place.
            If ThisSite.ChatSearchSelectedChatUID.Length = 0 Then

                If ListSearchedChats.Items.Count > 0 Then

                    If SearchedChatsScollViewer IsNot Nothing Then

                        SearchedChatsScollViewer.ScrollToTop()

                    End If

                End If

            End If

            WhileFilling = False

            FirePropertyChanged("HeaderSearch")
            FirePropertyChanged("SearchEnabled")
            FirePropertyChanged("SearchRunningVisibility")

            FirePropertyChanged("NextButtonEnabled")
            FirePropertyChanged("PreviousButtonEnabled")
            FirePropertyChanged("SelectDateEnabled")

        Catch ex As Exception

            SystemError("SiteControl.UpdateChatSearchView")
            WhileFilling = False

        End Try

    End Sub

    ''' <summary>
    ''' Header for the search tab: a loading text while a search runs, the result count when there
    ''' are rows, and blank otherwise. It is re-notified by name after each search starts and after
    ''' each fill.
    ''' </summary>
    ReadOnly Property HeaderSearch() As String

        Get

            Dim MyResult As String

            If ThisSite IsNot Nothing Then

                If ThisSite.ChatSearchRunning Then

                    MyResult = DefaultTextStrings.Loading & "..."

                ElseIf SearchedChats IsNot Nothing AndAlso SearchedChats.Count > 0 Then

                    MyResult = DefaultTextStrings.Chats & " " & SearchedChats.Count.ToString

                Else

                    MyResult = ""

                End If

            Else

                MyResult = ""

            End If

            Return MyResult

        End Get

    End Property

    ''' <summary>
    ''' Pushes the date, site and server into the visit list only when its tab is showing. The date
    ''' buttons are re-notified either way, because their enabled state follows the running flags.
    ''' </summary>
    Public Sub UpdateVisitListView()

        Try

            If TabPreviousVisits.IsSelected Then

                VisitList.ViewingDate = ViewingDate
                VisitList.ThisSite = ThisSite
                VisitList.WhosOn = WhosOn

                VisitList.UpdateVisitListView()

            End If

            FirePropertyChanged("NextButtonEnabled")
            FirePropertyChanged("PreviousButtonEnabled")
            FirePropertyChanged("SelectDateEnabled")

        Catch ex As Exception

            SystemError("SiteControl.UpdateVisitListView")


        End Try

    End Sub

    ''' <summary>
    ''' Shows results only when the Reports tab is showing and ShowReports has already created the
    ''' view; otherwise they are dropped.
    ''' </summary>
    Public Sub UpdateReportView(ThisResults As clsUserReportResultSet)

        Try
            If TabReports.IsSelected Then

                If ReportsView IsNot Nothing Then

                    ReportsView.ShowReport(ThisResults)

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.UpdateReportView")

        End Try

    End Sub

    ''' <summary>
    ''' Searches the visual tree below O depth-first and returns the first ScrollViewer found, O
    ''' itself included. Returns Nothing when there is none yet, such as before the list's template
    ''' is applied, or when the walk throws.
    ''' </summary>
    Private Function GetScrollViewer(O As DependencyObject) As ScrollViewer

        Try

            Dim CheckViewer = TryCast(O, ScrollViewer)

            If CheckViewer IsNot Nothing Then

                Return CheckViewer

            Else

                For I As Integer = 0 To VisualTreeHelper.GetChildrenCount(O) - 1

                    Dim Child As DependencyObject = VisualTreeHelper.GetChild(O, I)
                    Dim Result As ScrollViewer = GetScrollViewer(Child)

                    If Result IsNot Nothing Then

                        Return Result

                    End If

                Next

                Return Nothing

            End If


        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Shows a chat whose detail is available. If it is the selected search result, the search pane
    ''' is updated first, and the method stops unless the same chat is also selected in Previous
    ''' Chats. It also stops when the chat is not the selected previous chat while the pane is open,
    ''' so updates for other chats do not replace the one being read; with the pane closed, any chat
    ''' is shown.
    ''' </summary>
    Public Sub UpdatePreviousChat(ThisPreviousChat As clsPreviousChat)

        Try

            If ThisPreviousChat.ChatUID = ThisSite.ChatSearchSelectedChatUID Then

                UpdateSearchedChat(ThisPreviousChat)

                If ThisSite.PreviousChatSelectedChatUID.Length = 0 Then

                    Exit Sub

                ElseIf Not ThisPreviousChat.ChatUID = ThisSite.PreviousChatSelectedChatUID Then

                    Exit Sub

                End If

            End If

            If Not ThisPreviousChat.ChatUID = ThisSite.PreviousChatSelectedChatUID And PreviousChatVisible Then

                Exit Sub

            End If

            ' A new visitor wrapper is built only when the pane switches to a different chat
            ' object. For the same object, FillChat just redraws it.
            If PreviousChatView.ThisPreviousChat IsNot ThisPreviousChat Then

                PreviousChatChattingVisitor = New clsChattingVisitor(WhosOn)
                PreviousChatChattingVisitor.VisitorName = ThisPreviousChat.VisitorName
                PreviousChatChattingVisitor.Site = ThisSite

                PreviousChatView.ThisChattingVisitor = PreviousChatChattingVisitor
                PreviousChatView.ThisPreviousChat = ThisPreviousChat
                PreviousChatView.SiteControl = Me
                PreviousChatView.WhosOn = WhosOn

            End If

            PreviousChatView.FillChat()
            PreviousChatVisible = True
            FirePropertyChanged("PreviousChatVisibility")

            ' Keeps the selected row in view once the pane has opened.
            If ListPreviousChats.SelectedItem IsNot Nothing Then

                ListPreviousChats.ScrollIntoView(ListPreviousChats.SelectedItem)

            End If

            PreviousChatView.SetFocus()

        Catch ex As Exception

            SystemError("SiteControl.UpdatePreviousChat")

        End Try

    End Sub

    ''' <summary>
    ''' Redraws only the transcript lines when new lines arrive for the chat already on display; any
    ''' other chat is ignored.
    ''' </summary>
    Public Sub UpdatePreviousChatLines(ThisPreviousChat As clsPreviousChat)

        Try

            If PreviousChatView IsNot Nothing Then

                If PreviousChatView.ThisPreviousChat Is ThisPreviousChat Then

                    PreviousChatView.FillPreviousChatLines()

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.UpdatePreviousChatNewLines")

        End Try

    End Sub

    ''' <summary>
    ''' Search-pane counterpart of UpdatePreviousChat. It ignores a chat that is not the selected
    ''' search result while the pane is open; otherwise it fills the pane, reusing the current
    ''' wrapper when the chat object has not changed.
    ''' </summary>
    Public Sub UpdateSearchedChat(ThisPreviousChat As clsPreviousChat)

        Try

            If Not ThisPreviousChat.ChatUID = ThisSite.ChatSearchSelectedChatUID And PreviousChatSearchVisible Then

                Exit Sub

            End If

            If SearchedChatView.ThisPreviousChat IsNot ThisPreviousChat Then

                PreviousChatChattingVisitor = New clsChattingVisitor(WhosOn)
                PreviousChatChattingVisitor.VisitorName = ThisPreviousChat.VisitorName
                PreviousChatChattingVisitor.Site = ThisSite

                SearchedChatView.ThisChattingVisitor = PreviousChatChattingVisitor
                SearchedChatView.ThisPreviousChat = ThisPreviousChat
                SearchedChatView.SiteControl = Me
                SearchedChatView.WhosOn = WhosOn

            End If

            SearchedChatView.FillChat()
            PreviousChatSearchVisible = True
            FirePropertyChanged("ChatSearchDetailVisibility")

            If ListSearchedChats.SelectedItem IsNot Nothing Then

                ListSearchedChats.ScrollIntoView(ListSearchedChats.SelectedItem)

            End If

            SearchedChatView.Focus()

        Catch ex As Exception

            SystemError("SiteControl.UpdateSearchedChat")


        End Try

    End Sub

    ''' <summary>
    ''' Opens the shared ticket window for a previous chat. One window instance in Globals is
    ''' reused; its live-chat visitor is cleared so Fill works from the previous chat, and the main
    ''' window becomes its owner.
    ''' </summary>
    Public Sub PreviousChatWindowTicketClicked(ThisPreviousChat As clsPreviousChat)

        Try

            ' Created on first use and kept in Globals, so later clicks reuse the same window.
            If Globals.TicketSubmitWindow Is Nothing Then

                Globals.TicketSubmitWindow = New TicketWindow

            End If

            Globals.TicketSubmitWindow.ThisChattingVisitor = Nothing
            Globals.TicketSubmitWindow.ThisPreviousChat = ThisPreviousChat
            Globals.TicketSubmitWindow.WhosOn = WhosOn
            Globals.TicketSubmitWindow.Fill()

            Globals.TicketSubmitWindow.Owner = Application.Current.MainWindow
            Globals.TicketSubmitWindow.Show()

        Catch ex As Exception

            SystemError("SiteControl.PreviousChatWindowTicketClicked")

        End Try

    End Sub

    ''' <summary>
    ''' Closes the detail pane and clears the selection key, so clicking the same row again reopens
    ''' it. The row and the view are refreshed so grouping and sorting pick up changes made while it
    ''' was open, and the unread badge is re-evaluated.
    ''' </summary>
    Public Sub PreviousChatWindowClose(ThisPreviousChat As clsPreviousChat)

        Try

            PreviousChatVisible = False
            ThisSite.PreviousChatSelectedChatUID = ""

            If ThisPreviousChat IsNot Nothing Then

                PreviousChats.RefreshChat(ThisPreviousChat)
                ViewPreviousChats.Refresh()

            End If

            FirePropertyChanged("PreviousChatVisibility")
            FirePropertyChanged("PreviousChatsTabUnRead")

            If ListPreviousChats.SelectedItem IsNot Nothing Then

                ListPreviousChats.ScrollIntoView(ListPreviousChats.SelectedItem)

            End If

        Catch ex As Exception

            SystemError("SiteControl.PreviousChatWindowClose")

        End Try

    End Sub

    ''' <summary>
    ''' Search counterpart of PreviousChatWindowClose. It leaves the unread badge alone, since that
    ''' badge counts only the previous chats for ViewingDate.
    ''' </summary>
    Public Sub PreviousSearchChatWindowClose(ThisPreviousChat As clsPreviousChat)

        Try

            PreviousChatSearchVisible = False
            ThisSite.ChatSearchSelectedChatUID = ""

            If ThisPreviousChat IsNot Nothing Then

                SearchedChats.RefreshChat(ThisPreviousChat)
                ViewSearchedChats.Refresh()

            End If

            FirePropertyChanged("ChatSearchDetailVisibility")

            If ListSearchedChats.SelectedItem IsNot Nothing Then

                ListSearchedChats.ScrollIntoView(ListSearchedChats.SelectedItem)

            End If

        Catch ex As Exception

            SystemError("SiteControl.PreviousSearchChatWindowClose")

        End Try

    End Sub

    ''' <summary>
    ''' Forwards visit detail to the visit list. There is no error handling here, so exceptions
    ''' reach the caller.
    ''' </summary>
    Public Sub UpdateVisitListDetail(ThisVisit As clsVisitList)

        If VisitList IsNot Nothing Then

            VisitList.UpdateVisitorDetail(ThisVisit)

        End If

    End Sub

    ''' <summary>
    ''' The Summary tab needs a connected user, a server and the summary right.
    ''' </summary>
    ReadOnly Property SummaryVisibility As Visibility

        Get
            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                If MyConnectedUser.Rights.CanViewSummary Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed
        End Get

    End Property

    ReadOnly Property PreviousChatVisibility As Visibility
        Get
            If PreviousChatVisible Then

                Return Visibility.Visible

            Else

                Return Visibility.Collapsed

            End If
        End Get
    End Property

    ''' <summary>
    ''' The Previous Chats tab needs report or chat rights; users with chat rights alone later see
    ''' only their own chats.
    ''' </summary>
    ReadOnly Property PreviousChatsVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                If MyConnectedUser.Rights.CanViewReports Or MyConnectedUser.Rights.CanChat Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ''' <summary>
    ''' Chat search needs an 18 server and report rights.
    ''' </summary>
    ReadOnly Property ChatSearchVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                If WhosOnIs18Server And MyConnectedUser.Rights.CanViewReports Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ''' <summary>
    ''' The tracking code tab needs an admin on an 18 server whose gateway uses an external address,
    ''' for a site without embedded code. FillSite builds the tab's content on the shorter test of
    ''' admin rights and no embedded code.
    ''' </summary>
    ReadOnly Property TrackingCodeVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing AndAlso ThisSite IsNot Nothing Then

                If WhosOnIs18Server And MyConnectedUser.Rights.Admin Then

                    If WhosOn.GatewayUsingExternalAddress AndAlso Not ThisSite.HasCodeEmbedded Then

                        Return Visibility.Visible

                    End If

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ''' <summary>
    ''' Previous Visits needs an 18 server above revision 635 or any 19 server, plus report rights.
    ''' </summary>
    ReadOnly Property PreviousVisitsVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                If ((WhosOnIs18Server And WhosOnServerRevision > 635) Or WhosOnIs19Server) And MyConnectedUser.Rights.CanViewReports Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ''' <summary>
    ''' Visible by default, and hidden only when a connected user with a server has visitor events
    ''' disabled.
    ''' </summary>
    ReadOnly Property CurrentVisitsVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                If MyConnectedUser.VisitorEventsDisabled Then

                    Return Visibility.Collapsed

                End If

            End If

            Return Visibility.Visible

        End Get

    End Property

    ReadOnly Property ChatSearchDetailVisibility As Visibility
        Get
            If PreviousChatSearchVisible Then

                Return Visibility.Visible

            Else

                Return Visibility.Collapsed

            End If
        End Get
    End Property

    ''' <summary>
    ''' Admin parts need the save-settings right on an 18 server; any error while reading the rights
    ''' falls back to Collapsed.
    ''' </summary>
    ReadOnly Property AdminVisibility As Visibility
        Get
            Try

                If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                    If MyConnectedUser.Rights.CanSaveSettings And WhosOnIs18Server Then

                        Return Visibility.Visible

                    Else

                        Return Visibility.Collapsed

                    End If

                Else

                    Return Visibility.Collapsed

                End If

            Catch ex As Exception

                Return Visibility.Collapsed

            End Try

        End Get

    End Property

    ReadOnly Property ChartVisibility As Visibility

        Get

            If ChartVisible Then

                Return Visibility.Visible

            Else

                Return Visibility.Collapsed

            End If

        End Get
    End Property

    ''' <summary>
    ''' Forwards a live visitor change to the current visit list, logging any failure.
    ''' </summary>
    Public Sub UpdateVisitor(ThisVisitor As clsVisitor)

        Try

            VisitListCurrent.UpdateVisitor(ThisVisitor)

        Catch ex As Exception

            SystemError("SiteControl.UpdateVisitor")

        End Try

    End Sub

    Public Sub RemoveVisitor(GridKey As String)

        Try

            VisitListCurrent.RemoveVisitor(GridKey)

        Catch ex As Exception

            SystemError("SiteControl.RemoveVisitor")

        End Try

    End Sub

    ''' <summary>
    ''' Picks a first tab only when none is selected yet: Today for summary rights, otherwise Visits
    ''' when visitor events are enabled, and otherwise nothing. With no connected user, or on any
    ''' error, Today is selected.
    ''' </summary>
    Public Sub SetSelectedTab()

        Try

            If Tabs.SelectedIndex = -1 Then

                If MyConnectedUser IsNot Nothing Then

                    If MyConnectedUser.Rights.CanViewSummary Then

                        TabToday.IsSelected = True

                    ElseIf Not MyConnectedUser.VisitorEventsDisabled Then

                        TabVisits.IsSelected = True

                    End If

                Else

                    TabToday.IsSelected = True

                End If

            End If

        Catch ex As Exception

            TabToday.IsSelected = True

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the Today tab for ViewingDate. It stops both timers, works out the weekday, and
    ''' clears the three gauge panels before any early exit, so a missing site or user leaves them
    ''' empty. Without the summary right only the bindings are refreshed, and with no totals for the
    ''' date the panels are hidden. Otherwise the gauges get headings, are added back and filled,
    ''' and the two-minute summary poll starts when the date is the site's today.
    ''' </summary>
    Public Sub FillSite()

        Try

            RefreshStatsTimer.Stop()
            GetTodaysStatsTimer.Stop()

            ' Weekday counts Sunday as 1, so subtracting 1 gives a zero-based index: a Monday
            ' gives 2 and is stored as DayNo 1, with Day holding its short name.
            DayNo = Weekday(ViewingDate)
            Day = WeekdayName(DayNo, True)

            DayNo -= 1

            WrapToday.Children.Clear()
            WrapChats.Children.Clear()
            WrapMonth.Children.Clear()

            ' Stats Tabs
            If ThisSite Is Nothing Then

                ' Leaves the cleared panels empty when there is no site to show.
                Exit Sub

            End If

            If MyConnectedUser Is Nothing Then

                Exit Sub

            End If

            ' Summary tab
            If Not MyConnectedUser.Rights.CanViewSummary Then

                ' Users without the summary right get no gauges, only refreshed bindings so that
                ' tab visibility updates.
                Refresh()

                Exit Sub

            End If

            ' Admins of a site without embedded tracking code get the tracking code control. It is
            ' created once and refreshed for the current site on every fill.
            If MyConnectedUser.Rights.Admin And Not ThisSite.HasCodeEmbedded Then

                If TrackingCode Is Nothing Then

                    TrackingCode = New SiteTrackingCodeControl
                    ContentTracking.Content = TrackingCode

                End If

                TrackingCode.ThisSite = ThisSite
                TrackingCode.WhosOn = WhosOn
                TrackingCode.Refresh()

            End If

            ' A date without stored totals hides all three panels instead of showing empty gauges.
            MyTotals = ThisSite.TotalsForDate(ViewingDate)

            If MyTotals Is Nothing Then

                WrapToday.Visibility = System.Windows.Visibility.Collapsed
                WrapChats.Visibility = System.Windows.Visibility.Collapsed
                WrapMonth.Visibility = System.Windows.Visibility.Collapsed

                Refresh()

                Exit Sub

            Else

                WrapToday.Visibility = System.Windows.Visibility.Visible
                WrapChats.Visibility = System.Windows.Visibility.Visible
                WrapMonth.Visibility = System.Windows.Visibility.Visible

            End If

            ' Traffic stats
            NewVisitors.Heading = DefaultTextStrings.NewVisitors
            WrapToday.Children.Add(NewVisitors)

            TotalVisitors.Heading = DefaultTextStrings.TotalVisitors
            WrapToday.Children.Add(TotalVisitors)

            PageViews.Heading = DefaultTextStrings.PageViews
            WrapToday.Children.Add(PageViews)

            Prospects.Heading = DefaultTextStrings.Prospects
            WrapToday.Children.Add(Prospects)

            ' Chat stats
            Chats.Heading = DefaultTextStrings.ChatRequests
            WrapChats.Children.Add(Chats)

            ChatsMissed.Heading = DefaultTextStrings.MissedChats
            WrapChats.Children.Add(ChatsMissed)

            ChatsWaitTime.Heading = DefaultTextStrings.AnsweredOnTime
            WrapChats.Children.Add(ChatsWaitTime)

            ' This gauge shows the sentiment-and-rating layout instead of a plain count.
            ChatsSentiment.ShowingSentiment = True

            ChatsSentiment.Heading = DefaultTextStrings.SentimentAndRating

            ' The sentiment gauge is added only when the server reports the Version18 capability,
            ' although UpdateStats fills it either way.
            If WhosOn.Capabilities.Version18 Then

                WrapChats.Children.Add(ChatsSentiment)

            End If

            ' Month stats
            MonthNewVisitors.Heading = DefaultTextStrings.NewVisitors
            WrapMonth.Children.Add(MonthNewVisitors)

            MonthTotalVisitors.Heading = DefaultTextStrings.TotalVisitors
            WrapMonth.Children.Add(MonthTotalVisitors)

            MonthProspects.Heading = DefaultTextStrings.Prospects
            WrapMonth.Children.Add(MonthProspects)

            MonthChats.Heading = DefaultTextStrings.Chats
            WrapMonth.Children.Add(MonthChats)

            ' Fills every gauge now, and again for the chat gauges with the chats currently held
            ' for the date.
            UpdateStats()
            UpdateChatStats()

            Refresh()

            ' Compared with ThisSite.SiteCurrentTime rather than the local clock, so today is
            ' judged by the site's time.
            If ViewingDate.Date = ThisSite.SiteCurrentTime.Date Then

                GetTodaysStatsTimer.Start()

            Else

                GetTodaysStatsTimer.Stop()

            End If

        Catch ex As Exception

            SystemError("SiteControl.FillSite")

        End Try

    End Sub

    ''' <summary>
    ''' Called when fresh stats arrive. For the site's today it starts the five-second debounce
    ''' unless it is already running, so UpdateStats runs once after a burst. The site name binding
    ''' is re-notified every time, and On Error Resume Next hides failures such as a missing site.
    ''' </summary>
    Public Sub StatsRefresh()

        On Error Resume Next

        If ViewingDate = ThisSite.SiteCurrentTime.Date Then

            If Not RefreshStatsTimer.IsEnabled Then

                RefreshStatsTimer.Start()

            End If

        End If

        FirePropertyChanged("SiteName")

    End Sub

    ''' <summary>
    ''' Stops the two-minute summary poll if it is running; FillSite starts it again when today is
    ''' shown.
    ''' </summary>
    Public Sub StopTodaysStatsTimer()

        On Error Resume Next

        If GetTodaysStatsTimer.IsEnabled Then

            GetTodaysStatsTimer.Stop()

        End If

    End Sub

    ''' <summary>
    ''' Single-shot: stops itself, then redraws all gauges from MyTotals; errors are swallowed.
    ''' </summary>
    Public Sub RefreshStatsTimer_Tick(sender As Object, e As EventArgs)

        Try

            RefreshStatsTimer.Stop()

            UpdateStats()

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Single-shot: stops itself and asks the server for a new day summary for this site. Only the
    ''' next FillSite starts it again.
    ''' </summary>
    Public Sub GetsTodaysStatsTimer_Tick(sender As Object, e As EventArgs)

        Try

            GetTodaysStatsTimer.Stop()

            WhosOn.GetDaySummary(ThisSite)

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Fills every gauge from MyTotals and the site's weekday averages and month totals, then
    ''' redraws the chart if it is open. A day gauge shows its count as the footer and the weekday
    ''' average as the subfooter, with count over average as the percentage: 30 new visitors against
    ''' an average of 20 gives CInt(1.5 * 100) = 150. A count with a zero average shows 100, and a
    ''' zero count shows 0. It needs FillSite to have set DayNo and Day for this date, and does
    ''' nothing while MyTotals is Nothing.
    ''' </summary>
    Public Sub UpdateStats()

        Try

            If MyTotals Is Nothing Then

                Exit Sub

            End If

            ' Scratch totals that receive this month plus today in the month section below.
            Dim ThisTotal As New clsDayTotals

            ' Records on the site when the gauges were last redrawn.
            ThisSite.StatsLastUpdated = Now

            ' Traffic stats
            NewVisitors.Footer = MyTotals.NoNewVisitorsToday.ToString
            ' TotalsWeekDays is indexed by the zero-based DayNo, so it must hold an entry for
            ' every weekday.
            NewVisitors.SubFooter = DefaultTextStrings.AveFor & " " & Day & " " & ThisSite.TotalsWeekDays(DayNo).AverageNewVisitors.ToString

            If MyTotals.NoNewVisitorsToday > 0 And ThisSite.TotalsWeekDays(DayNo).AverageNewVisitors > 0 Then

                ' CInt rounds the ratio to a whole percentage, and values above 100 are kept as
                ' they are.
                NewVisitors.Percentage = CInt((MyTotals.NoNewVisitorsToday / ThisSite.TotalsWeekDays(DayNo).AverageNewVisitors) * 100)

            ElseIf MyTotals.NoNewVisitorsToday > 0 Then

                NewVisitors.Percentage = 100

            Else

                NewVisitors.Percentage = 0

            End If

            TotalVisitors.Footer = MyTotals.NoVisitorsToday.ToString
            TotalVisitors.SubFooter = DefaultTextStrings.AveFor & " " & Day & " " & ThisSite.TotalsWeekDays(DayNo).AverageTotalVisitors.ToString

            If MyTotals.NoVisitorsToday > 0 And ThisSite.TotalsWeekDays(DayNo).AverageTotalVisitors > 0 Then

                TotalVisitors.Percentage = CInt((MyTotals.NoVisitorsToday / ThisSite.TotalsWeekDays(DayNo).AverageTotalVisitors) * 100)

            ElseIf MyTotals.NoVisitorsToday > 0 Then

                TotalVisitors.Percentage = 100

            Else

                TotalVisitors.Percentage = 0

            End If

            PageViews.Footer = MyTotals.NoPageViews.ToString
            PageViews.SubFooter = DefaultTextStrings.AveFor & " " & Day & " " & ThisSite.TotalsWeekDays(DayNo).AveragePageViews.ToString

            If MyTotals.NoPageViews > 0 And ThisSite.TotalsWeekDays(DayNo).AveragePageViews > 0 Then

                PageViews.Percentage = CInt((MyTotals.NoPageViews / ThisSite.TotalsWeekDays(DayNo).AveragePageViews) * 100)

            ElseIf MyTotals.NoPageViews > 0 Then

                PageViews.Percentage = 100

            Else

                PageViews.Percentage = 0

            End If

            Prospects.Footer = MyTotals.NoProspects.ToString
            Prospects.SubFooter = DefaultTextStrings.AveFor & " " & Day & " " & ThisSite.TotalsWeekDays(DayNo).AverageProspects.ToString

            If MyTotals.NoProspects > 0 And ThisSite.TotalsWeekDays(DayNo).AverageProspects > 0 Then

                Prospects.Percentage = CInt((MyTotals.NoProspects / ThisSite.TotalsWeekDays(DayNo).AverageProspects) * 100)

            ElseIf MyTotals.NoProspects > 0 Then

                Prospects.Percentage = 100

            Else

                Prospects.Percentage = 0

            End If

            ' Chat stats

            Chats.Footer = MyTotals.NoChatRequests.ToString
            Chats.SubFooter = DefaultTextStrings.AveFor & " " & Day & " " & ThisSite.TotalsWeekDays(DayNo).AverageChats.ToString

            If MyTotals.NoChatRequests > 0 And ThisSite.TotalsWeekDays(DayNo).AverageChats > 0 Then

                Chats.Percentage = CInt((MyTotals.NoChatRequests / ThisSite.TotalsWeekDays(DayNo).AverageChats) * 100)

            ElseIf MyTotals.NoChatRequests > 0 Then

                Chats.Percentage = 100

            Else

                Chats.Percentage = 0

            End If

            ChatsMissed.Footer = MyTotals.NoChatsMissed.ToString

            ' Missed chats as a share of requests: 3 missed out of 12 gives 25. Misses with zero
            ' requests show 100.
            If MyTotals.NoChatsMissed > 0 And MyTotals.NoChatRequests > 0 Then

                ChatsMissed.Percentage = CInt((MyTotals.NoChatsMissed / MyTotals.NoChatRequests) * 100)

            ElseIf MyTotals.NoChatsMissed > 0 Then

                ChatsMissed.Percentage = 100

            Else

                ChatsMissed.Percentage = 0

            End If

            ' Wait figures come from the stored previous chats for the date, not from MyTotals, so
            ' they change as those chats load or update.
            Dim AveWaitSecs As Integer = ThisSite.PreviousChats.AverageWaitSecondsForDate(ViewingDate)
            Dim PickedUpOnTime As Integer = ThisSite.PreviousChats.PickedUpOnTime(ViewingDate)

            ChatsWaitTime.Footer = PickedUpOnTime.ToString

            If PickedUpOnTime > 0 And MyTotals.NoChatRequests > 0 Then

                ' On-time share: 9 chats picked up on time out of 12 requests gives 75. No
                ' pickups, or no requests, gives 0.
                ChatsWaitTime.Percentage = CInt((PickedUpOnTime / MyTotals.NoChatRequests) * 100)

            Else

                ChatsWaitTime.Percentage = 0

            End If

            ChatsWaitTime.SubFooter = DefaultTextStrings.AveWaitTime & " " & DurationFromSeconds(AveWaitSecs)

            ' The average sentiment serves both as the footer text and directly as the gauge
            ' percentage.
            ChatsSentiment.Footer = MyTotals.AverageSentiment.ToString
            ChatsSentiment.Percentage = MyTotals.AverageSentiment

            If MyTotals.AverageRating > 0 Then

                ' Repeats one symbol-font character once per point of the average rating, so an
                ' average of 4 shows four of them; zero or below leaves the subfooter blank.
                ChatsSentiment.SubFooter = StrDup(MyTotals.AverageRating, ChrW(Convert.ToInt32("f005", 16)))

            Else

                ChatsSentiment.SubFooter = ""

            End If

            ' Month stats

            ThisTotal.Combine(ThisSite.TotalsThisMonth, ThisSite.TotalsToday)

            ' Each month gauge compares this month so far, made of month totals combined with
            ' today, with last month up to the same day. 120 against 100 gives 120 with IsDown
            ' False, and 80 against 100 gives 80 with IsDown True. When last month's figure is
            ' zero, a non-zero count shows 100 and IsDown stays False.
            MonthNewVisitors.Footer = ThisTotal.NoNewVisitorsToday.ToString
            MonthNewVisitors.SubFooter = DefaultTextStrings.PrevToDate & " " & ThisSite.TotalsLastMonthToCurrentDay.NoNewVisitorsToday.ToString

            If ThisTotal.NoNewVisitorsToday > 0 And ThisSite.TotalsLastMonthToCurrentDay.NoNewVisitorsToday > 0 Then

                MonthNewVisitors.Percentage = CInt((ThisTotal.NoNewVisitorsToday / ThisSite.TotalsLastMonthToCurrentDay.NoNewVisitorsToday) * 100)

                If ThisTotal.NoNewVisitorsToday < ThisSite.TotalsLastMonthToCurrentDay.NoNewVisitorsToday Then

                    MonthNewVisitors.IsDown = True

                Else

                    MonthNewVisitors.IsDown = False

                End If

            Else

                If ThisTotal.NoNewVisitorsToday > 0 Then

                    MonthNewVisitors.Percentage = 100

                Else

                    MonthNewVisitors.Percentage = 0

                End If

                MonthNewVisitors.IsDown = False

            End If


            MonthTotalVisitors.Footer = ThisTotal.NoVisitorsToday.ToString
            MonthTotalVisitors.SubFooter = DefaultTextStrings.PrevToDate & " " & ThisSite.TotalsLastMonthToCurrentDay.NoVisitorsToday.ToString

            If ThisTotal.NoVisitorsToday > 0 And ThisSite.TotalsLastMonthToCurrentDay.NoVisitorsToday > 0 Then

                MonthTotalVisitors.Percentage = CInt((ThisTotal.NoVisitorsToday / ThisSite.TotalsLastMonthToCurrentDay.NoVisitorsToday) * 100)

                If ThisTotal.NoVisitorsToday < ThisSite.TotalsLastMonthToCurrentDay.NoVisitorsToday Then

                    MonthTotalVisitors.IsDown = True

                Else

                    MonthTotalVisitors.IsDown = False

                End If

            Else

                If ThisTotal.NoVisitorsToday > 0 Then

                    MonthTotalVisitors.Percentage = 100

                Else

                    MonthTotalVisitors.Percentage = 0

                End If

                MonthTotalVisitors.IsDown = False

            End If

            MonthProspects.Footer = ThisTotal.NoProspects.ToString
            MonthProspects.SubFooter = DefaultTextStrings.PrevToDate & " " & ThisSite.TotalsLastMonthToCurrentDay.NoProspects.ToString

            If ThisTotal.NoProspects > 0 And ThisSite.TotalsLastMonthToCurrentDay.NoProspects > 0 Then

                MonthProspects.Percentage = CInt((ThisTotal.NoProspects / ThisSite.TotalsLastMonthToCurrentDay.NoProspects) * 100)

                If ThisTotal.NoProspects < ThisSite.TotalsLastMonthToCurrentDay.NoProspects Then

                    MonthProspects.IsDown = True

                Else

                    MonthProspects.IsDown = False

                End If

            Else

                If ThisTotal.NoProspects > 0 Then

                    MonthProspects.Percentage = 100

                Else

                    MonthProspects.Percentage = 0

                End If

                MonthProspects.IsDown = False

            End If

            MonthChats.Footer = ThisTotal.NoChatRequests.ToString
            MonthChats.SubFooter = DefaultTextStrings.PrevToDate & " " & ThisSite.TotalsLastMonthToCurrentDay.NoChatRequests.ToString

            If ThisTotal.NoChatRequests > 0 And ThisSite.TotalsLastMonthToCurrentDay.NoChatRequests > 0 Then

                MonthChats.Percentage = CInt((ThisTotal.NoChatRequests / ThisSite.TotalsLastMonthToCurrentDay.NoChatRequests) * 100)

                If ThisTotal.NoChatRequests < ThisSite.TotalsLastMonthToCurrentDay.NoChatRequests Then

                    MonthChats.IsDown = True

                Else

                    MonthChats.IsDown = False

                End If

            Else

                If ThisTotal.NoChatRequests > 0 Then

                    MonthChats.Percentage = 100

                Else

                    MonthChats.Percentage = 0

                End If

                MonthChats.IsDown = False

            End If

            ' The chart follows the same date and is redrawn only while it is shown.
            If ChartVisible Then

                FillChart()

            End If

        Catch ex As Exception

            SystemError("SiteControl.UpdateStats")

        End Try

    End Sub

    ''' <summary>
    ''' Redraws only the chat gauges for requests, missed and on-time answers, using the same rules
    ''' as UpdateStats. It is called after the day's previous chats change, because the on-time
    ''' figures are computed from them.
    ''' </summary>
    Private Sub UpdateChatStats()

        Try

            If MyTotals Is Nothing Then

                Exit Sub

            End If

            Chats.Footer = MyTotals.NoChatRequests.ToString
            Chats.SubFooter = DefaultTextStrings.AveFor & " " & Day & " " & ThisSite.TotalsWeekDays(DayNo).AverageChats.ToString

            If MyTotals.NoChatRequests > 0 And ThisSite.TotalsWeekDays(DayNo).AverageChats > 0 Then

                Chats.Percentage = CInt((MyTotals.NoChatRequests / ThisSite.TotalsWeekDays(DayNo).AverageChats) * 100)

            ElseIf MyTotals.NoChatRequests > 0 Then

                Chats.Percentage = 100

            Else

                Chats.Percentage = 0

            End If

            ChatsMissed.Footer = MyTotals.NoChatsMissed.ToString

            If MyTotals.NoChatsMissed > 0 And MyTotals.NoChatRequests > 0 Then

                ChatsMissed.Percentage = CInt((MyTotals.NoChatsMissed / MyTotals.NoChatRequests) * 100)

            ElseIf MyTotals.NoChatsMissed > 0 Then

                ChatsMissed.Percentage = 100

            Else

                ChatsMissed.Percentage = 0

            End If

            Dim AveWaitSecs As Integer = ThisSite.PreviousChats.AverageWaitSecondsForDate(ViewingDate)
            Dim PickedUpOnTime As Integer = ThisSite.PreviousChats.PickedUpOnTime(ViewingDate)

            ChatsWaitTime.Footer = PickedUpOnTime.ToString

            If PickedUpOnTime > 0 And MyTotals.NoChatRequests > 0 Then

                ChatsWaitTime.Percentage = CInt((PickedUpOnTime / MyTotals.NoChatRequests) * 100)

            Else

                ChatsWaitTime.Percentage = 0

            End If

            ChatsWaitTime.SubFooter = DefaultTextStrings.AveWaitTime & " " & DurationFromSeconds(AveWaitSecs)

        Catch ex As Exception

            SystemError("SiteControl.UpdateChatStats")

        End Try

    End Sub

    ''' <summary>
    ''' SelectionChanged is a routed event, so selections in lists and combos inside the tabs bubble
    ''' up here too; comparing SelectedIndex with intCurrentTab lets only real tab changes through.
    ''' Date navigation shows only on Today, Previous Chats and Previous Visits. ViewDate is
    ''' re-notified because it goes blank on the search tab, the newly shown tab loads its data, and
    ''' marking the event handled stops it bubbling further.
    ''' </summary>
    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Try

            If Tabs.SelectedIndex <> intCurrentTab Then

                intCurrentTab = Tabs.SelectedIndex

                ' The tab items may not exist yet during early template events, so they are
                ' checked first.
                If TabToday IsNot Nothing And TabPreviousChats IsNot Nothing Then

                    If TabToday.IsSelected Or TabPreviousChats.IsSelected Or TabPreviousVisits.IsSelected Then

                        btnPrevious.Visibility = Visibility.Visible
                        btnNext.Visibility = Visibility.Visible
                        btnSelectDate.Visibility = Visibility.Visible

                    Else

                        btnPrevious.Visibility = Visibility.Collapsed
                        btnNext.Visibility = Visibility.Collapsed
                        btnSelectDate.Visibility = Visibility.Collapsed

                    End If

                    Me.FirePropertyChanged("ViewDate")

                End If

                If TabPreviousChats IsNot Nothing AndAlso TabPreviousChats.IsSelected Then

                    ' Previous Chats Selected
                    GetPreviousChats()

                End If

                If TabPreviousVisits IsNot Nothing AndAlso TabPreviousVisits.IsSelected Then

                    ' Visit List set
                    GetVisitList()

                End If

                If TabReports IsNot Nothing AndAlso TabReports.IsSelected Then

                    ' Reports Selected
                    ShowReports()

                End If

            End If

            e.Handled = True

        Catch ex As Exception

            SystemError("SiteControl.Tabs")

        End Try

    End Sub

    ''' <summary>
    ''' Creates the reports view on first use and refills it only when the site has changed, then
    ''' places it in the Reports tab.
    ''' </summary>
    Private Sub ShowReports()

        Try

            If ReportsView Is Nothing Then

                ReportsView = New SiteControlReports
                ReportsView.WhosOn = WhosOn

            End If

            If ReportsView.ThisSite IsNot ThisSite Then

                ReportsView.ThisSite = ThisSite
                ReportsView.Fill()

            End If

            ContentReports.Content = ReportsView

        Catch ex As Exception

            SystemError("SiteControl.ShowReports")

        End Try

    End Sub

    ''' <summary>
    ''' Raises a change notification without naming a property, so every binding on this control is
    ''' re-read. FillSite calls it on its exit paths once a site and user are known.
    ''' </summary>
    Public Sub Refresh()

        ' Notify site name

        On Error Resume Next
        FirePropertyChanged("")

    End Sub

    ReadOnly Property SiteName As String
        Get

            If ThisSite IsNot Nothing Then

                Return ThisSite.Description

            Else

                Return ""

            End If

        End Get
    End Property

    ReadOnly Property Domain As String
        Get
            If ThisSite IsNot Nothing Then

                Return ThisSite.Domain

            Else

                Return ""

            End If
        End Get
    End Property

    ''' <summary>
    ''' Blank on the search tab; Today or Yesterday by the site's clock; otherwise the full date
    ''' with weekday and month names.
    ''' </summary>
    ReadOnly Property ViewDate As String

        Get

            If TabChatSearch.IsSelected Then

                Return ""

            ElseIf ThisSite Is Nothing Then

                Return ""

            ElseIf ViewingDate.Date = ThisSite.SiteCurrentTime.Date Then

                Return DefaultTextStrings.Today

            ElseIf ViewingDate.Date = ThisSite.SiteCurrentTime.AddDays(-1).Date Then

                Return DefaultTextStrings.Yesterday

            Else

                Return ViewingDate.ToString("dddd d MMMM yyyy")

            End If

        End Get

    End Property

    ''' <summary>
    ''' The date picker and both arrows are disabled while any of the site's three server loads is
    ''' running.
    ''' </summary>
    ReadOnly Property SelectDateEnabled As Boolean

        Get

            If ThisSite IsNot Nothing Then

                If Not ThisSite.ChatSearchRunning And Not ThisSite.VisitListsRunning And Not ThisSite.ChatSearchRunningPrevious Then

                    Return True

                End If

            End If

            Return False

        End Get

    End Property

    ''' <summary>
    ''' Next is enabled only when the site has totals after ViewingDate, and btnNext additionally
    ''' refuses to move past the site's today.
    ''' </summary>
    ReadOnly Property NextButtonEnabled As Boolean
        Get

            If ThisSite IsNot Nothing AndAlso ThisSite.HasTotalsAfterDate(ViewingDate) Then

                If Not ThisSite.ChatSearchRunning And Not ThisSite.VisitListsRunning And Not ThisSite.ChatSearchRunningPrevious Then

                    Return True

                End If

            End If

            Return False

        End Get

    End Property

    ReadOnly Property PreviousButtonEnabled As Boolean

        Get

            If ThisSite IsNot Nothing AndAlso ThisSite.HasTotalsBeforeDate(ViewingDate) Then

                If Not ThisSite.ChatSearchRunning And Not ThisSite.VisitListsRunning And Not ThisSite.ChatSearchRunningPrevious Then

                    Return True

                End If

            End If

            Return False

        End Get

    End Property

    ''' <summary>
    ''' Reports need report rights together with admin or supervisor rights.
    ''' </summary>
    ReadOnly Property ReportsVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing Then

                If (MyConnectedUser.Rights.Admin Or MyConnectedUser.Rights.Supervisor) And MyConnectedUser.Rights.CanViewReports Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ''' <summary>
    ''' The Reports tab itself needs a 19 server and report rights.
    ''' </summary>
    ReadOnly Property ReportsTabVisibility As Visibility

        Get
            If MyConnectedUser IsNot Nothing And WhosOn IsNot Nothing Then

                If WhosOnIs19Server And MyConnectedUser.Rights.CanViewReports Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>
    ''' Visit list parts need report rights and an 18 server.
    ''' </summary>
    ReadOnly Property VisitListsVisibility As Visibility

        Get

            If MyConnectedUser IsNot Nothing Then

                If MyConnectedUser.Rights.CanViewReports And WhosOnIs18Server Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ''' <summary>
    ''' Badge on the Previous Chats tab. It shows when the user may view reports and respond to
    ''' missed chats, and the site holds missed chats for ViewingDate that are not yet handled.
    ''' </summary>
    ReadOnly Property PreviousChatsTabUnRead As Visibility

        Get

            If MyConnectedUser IsNot Nothing Then

                If MyConnectedUser.Rights.CanViewReports And MyConnectedUser.Rights.CanRespondToMissedChats AndAlso
                    ThisSite IsNot Nothing AndAlso
                    ThisSite.PreviousChats.CountMissedNotHandledForDate(ViewingDate) > 0 Then

                    Return Visibility.Visible

                End If

            End If

            Return Visibility.Collapsed

        End Get

    End Property

    ReadOnly Property CornerRadius As Integer
        Get
            Return MyTheme.CornerRadius
        End Get
    End Property

    ''' <summary>
    ''' Raises PropertyChanged for the given name; exceptions thrown by handlers are swallowed and
    ''' not passed to the caller.
    ''' </summary>
    Public Sub FirePropertyChanged(Name As String)

        Try

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Opens the clicked link with the system's default handler for its URI.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)

        System.Diagnostics.Process.Start(e.Uri.ToString())

    End Sub

    ''' <summary>
    ''' Moves back one day with no lower limit in this handler; the button's enabled state comes
    ''' from PreviousButtonEnabled.
    ''' </summary>
    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnPrevious.Click

        Try

            ViewingDate = ViewingDate.AddDays(-1)

            ViewingDateUpdated()

        Catch ex As Exception

            SystemError("SiteControl.btnPrevious")

        End Try

    End Sub

    ''' <summary>
    ''' Moves forward only while ViewingDate is before the site's today.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click

        Try

            If ViewingDate < ThisSite.SiteCurrentTime.Date Then

                ViewingDate = ViewingDate.AddDays(1)

                ViewingDateUpdated()

            End If

        Catch ex As Exception

            SystemError("SiteControl.btnNext")

        End Try

    End Sub

    ''' <summary>
    ''' Reloads everything for a new ViewingDate in this order: close any open detail and clear its
    ''' key, then redraw the gauges with FillSite. It next asks the server for the day's chats,
    ''' redisplays whatever chats are already held for the day, and requests the visit list if its
    ''' tab is showing. Without a site it does nothing.
    ''' </summary>
    Private Sub ViewingDateUpdated()

        If ThisSite IsNot Nothing Then

            PreviousChatVisible = False 'close a preview chat if one is open

            ThisSite.PreviousChatSelectedChatUID = ""

            FillSite()
            GetPreviousChats()
            UpdatePreviousChatsView()
            GetVisitList()

        End If

    End Sub

    ''' <summary>
    ''' Requests the day's previous chats unless a request is already running, and only for users
    ''' with report or chat rights. The running indicator is re-notified straight away.
    ''' </summary>
    Private Sub GetPreviousChats()

        Try

            If ThisSite.ChatSearchRunningPrevious Then

                Exit Sub

            End If

            If MyConnectedUser.Rights.CanViewReports Or MyConnectedUser.Rights.CanChat Then

                WhosOn.GetPreviousChatsForSite(ThisSite, ViewingDate)

                FirePropertyChanged("PreviousChatsRunningVisibility")

            End If

        Catch ex As Exception

            SystemError("SiteControl.GetPreviousChats")

        End Try

    End Sub

    ''' <summary>
    ''' On a 19 server, refreshes the Reports tab when it is showing.
    ''' </summary>
    Public Sub GetReport()

        Try

            If WhosOnIs19Server Then

                If TabReports.IsSelected Then

                    ShowReports()

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.GetReports")

        End Try

    End Sub


    ''' <summary>
    ''' Loads the visit list for ViewingDate, only on an 18 server with its tab showing, for users
    ''' with report rights, and when no load is already running. For a past date with a cached list,
    ''' the list is redisplayed only if the control shows another site or date. For today, or a date
    ''' without a cached list, the control is repopulated when it pointed elsewhere. A server
    ''' request goes out for past dates or when the control says today needs an update, with 19
    ''' servers using the direct request and others the web service.
    ''' </summary>
    Public Sub GetVisitList()

        Try

            If Not WhosOnIs18Server Then

                Exit Sub

            End If

            If Not TabPreviousVisits.IsSelected Then

                Exit Sub

            End If

            Dim ForcePopulate As Boolean

            If MyConnectedUser.Rights.CanViewReports And Not ThisSite.VisitListsRunning Then

                ' Today is always treated as uncached, because its list keeps growing.
                If Not ThisSite.HasVisitListForDate(ViewingDate) Or ViewingDate.Date = ThisSite.SiteCurrentTime.Date Then

                    If Not VisitList.ThisSite Is ThisSite Then

                        ForcePopulate = True

                    End If

                    If VisitList.ViewingDate <> ViewingDate Then

                        ForcePopulate = True

                    End If

                    VisitList.ThisSite = ThisSite
                    VisitList.WhosOn = WhosOn
                    VisitList.ViewingDate = ViewingDate

                    If ForcePopulate Then

                        VisitList.ViewingDate = ViewingDate
                        VisitList.UpdateVisitListView()

                    End If

                    ' Today is refetched only when the visit list reports that it needs it, while
                    ' past dates reaching this branch have no cached list and are always fetched.
                    If ViewingDate.Date <> ThisSite.SiteCurrentTime.Date Or VisitList.CurrentDayNeedsUpdate Then

                        If WhosOnIs19Server Then

                            WhosOn.GetVisitList(ThisSite, ViewingDate)

                        Else

                            WhosOn.GetVisitListViaWebService(ThisSite, ViewingDate)

                        End If

                    End If

                Else

                    ' A cached past date needs no request; it is only redisplayed when the control
                    ' shows something else.
                    If VisitList.ViewingDate <> ViewingDate Or VisitList.ThisSite IsNot ThisSite Then

                        VisitList.ThisSite = ThisSite
                        VisitList.WhosOn = WhosOn
                        VisitList.ViewingDate = ViewingDate

                        VisitList.UpdateVisitListView()

                    End If

                End If

            End If

            FirePropertyChanged("NextButtonEnabled")
            FirePropertyChanged("PreviousButtonEnabled")
            FirePropertyChanged("SelectDateEnabled")

        Catch ex As Exception

            SystemError("SiteControl.GetVisitList")

        End Try

    End Sub

    ''' <summary>
    ''' Opens the chat for the selected card. The key is compared with the stored selection so that
    ''' the mouse-down and the selection change, which both fire for one click, open the chat only
    ''' once.
    ''' </summary>
    Private Sub ListPreviousChats_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListPreviousChats.SelectionChanged

        Try

            If ListPreviousChats.SelectedItem IsNot Nothing Then

                Dim ThisChat As clsPreviousChatListView = TryCast(ListPreviousChats.SelectedItem, clsPreviousChatListView)

                If ThisChat IsNot Nothing Then

                    Dim SelectedKey As String = ThisChat.Key

                    If SelectedKey <> ThisSite.PreviousChatSelectedChatUID Then

                        ThisSite.PreviousChatSelectedChatUID = SelectedKey

                        PreviousChatClicked(SelectedKey)

                    End If

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.ListPreviousChats_SelectionChanged")

        End Try

    End Sub

    ''' <summary>
    ''' Handles clicks on an item that is already selected, which raise no SelectionChanged. After
    ''' the pane has been closed the stored key is empty, so clicking the still-selected row reopens
    ''' it. The item's container is found from the clicked element and its Tag is used as the chat
    ''' key; clicks outside an item, or a failing lookup, are ignored.
    ''' </summary>
    Private Sub ListPreviousChats_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ListPreviousChats.PreviewMouseLeftButtonDown

        Try

            Dim item As ListBoxItem = TryCast(ItemsControl.ContainerFromElement(TryCast(sender, ListBox), TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)

            If item IsNot Nothing Then

                Dim SelectedKey As String = item.Tag.ToString

                If SelectedKey <> ThisSite.PreviousChatSelectedChatUID Then

                    ThisSite.PreviousChatSelectedChatUID = SelectedKey

                    PreviousChatClicked(SelectedKey)

                End If

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Grid counterpart of the card selection handler. sender is read late-bound as the grid, and a
    ''' selection that cannot convert to a chat row throws and is swallowed.
    ''' </summary>
    Private Sub FlexGridPreviousChats_SelectionChanged(sender As Object, e As CellRangeEventArgs) Handles FlexGridPreviousChats.SelectionChanged

        Try

            Dim ThisChat As clsPreviousChatListView = sender.SelectedItem

            If ThisChat IsNot Nothing Then

                If ThisChat.Key <> ThisSite.PreviousChatSelectedChatUID Then

                    ThisSite.PreviousChatSelectedChatUID = ThisChat.Key

                    PreviousChatClicked(ThisChat.Key)

                End If

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Search counterpart of the card selection handler, keyed on
    ''' ThisSite.ChatSearchSelectedChatUID.
    ''' </summary>
    Private Sub ListSearchedChats_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListSearchedChats.SelectionChanged

        Try

            If ListSearchedChats.SelectedItem IsNot Nothing Then

                Dim ThisChat As clsPreviousChatListView = TryCast(ListSearchedChats.SelectedItem, clsPreviousChatListView)

                If ThisChat IsNot Nothing Then

                    Dim SelectedKey As String = ThisChat.Key

                    If SelectedKey <> ThisSite.ChatSearchSelectedChatUID Then

                        ThisSite.ChatSearchSelectedChatUID = SelectedKey

                        SearchedChatClicked(SelectedKey)

                    End If

                End If

            End If

        Catch ex As Exception

            SystemError("SiteControl.ListSearchedChats_SelectionChanged")

        End Try

    End Sub

    ''' <summary>
    ''' Search counterpart of the mouse-down handler, so an already-selected result can be reopened
    ''' after its pane was closed.
    ''' </summary>
    Private Sub ListSearchedChats_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ListSearchedChats.PreviewMouseLeftButtonDown

        Try

            Dim item As ListBoxItem = TryCast(ItemsControl.ContainerFromElement(TryCast(sender, ListBox), TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)

            If item IsNot Nothing Then

                Dim SelectedKey As String = item.Tag.ToString

                If SelectedKey <> ThisSite.ChatSearchSelectedChatUID Then

                    ThisSite.ChatSearchSelectedChatUID = SelectedKey

                    SearchedChatClicked(SelectedKey)

                End If

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Search counterpart of the grid selection handler.
    ''' </summary>
    Private Sub FlexGridChatSearch_SelectionChanged(sender As Object, e As CellRangeEventArgs) Handles FlexGridChatSearch.SelectionChanged

        Try

            Dim ThisChat As clsPreviousChatListView = sender.SelectedItem

            If ThisChat IsNot Nothing Then

                If ThisChat.Key <> ThisSite.ChatSearchSelectedChatUID Then

                    ThisSite.ChatSearchSelectedChatUID = ThisChat.Key

                    SearchedChatClicked(ThisChat.Key)

                End If

            End If

        Catch

        End Try

    End Sub


    ''' <summary>
    ''' Runs once after SetSearchedChatsGridView binds the search grid. It sizes the columns and
    ''' then shows the grid, which DoChatSearch hid, when there are results.
    ''' </summary>
    Public Sub ResizeColTimer_Tick(sender As Object, e As EventArgs)

        Try

            ResizeColTimer.Stop()

            AutoSizeCols(FlexGridChatSearch)

            If SearchedChats.Count > 0 Then

                FlexGridChatSearch.Visibility = Visibility.Visible

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Sizes columns from the first to the second-to-last, leaving the last column as it is. An
    ''' empty grid is left alone and errors are ignored.
    ''' </summary>
    Private Sub AutoSizeCols(Gd As C1.WPF.FlexGrid.C1FlexGrid)

        On Error Resume Next

        If Gd.Rows.Count > 0 Then

            Gd.AutoSizeColumns(0, Gd.Columns.Count - 2, 2, True, False)

        End If

    End Sub

    ''' <summary>
    ''' The previous chats grid is resized whenever its source changes, its rows finish loading, or
    ''' it is loaded.
    ''' </summary>
    Private Sub FlexGridPreviousChats_ItemsSourceChanged(sender As Object, e As EventArgs) Handles FlexGridPreviousChats.ItemsSourceChanged

        AutoSizeCols(FlexGridPreviousChats)

    End Sub

    Private Sub FlexGridPreviousChats_LoadedRows(sender As Object, e As EventArgs) Handles FlexGridPreviousChats.LoadedRows

        AutoSizeCols(FlexGridPreviousChats)

    End Sub

    Private Sub FlexGridPreviousChats_Loaded(sender As Object, e As RoutedEventArgs) Handles FlexGridPreviousChats.Loaded

        AutoSizeCols(FlexGridPreviousChats)

    End Sub

    ''' <summary>
    ''' Opens a chat from the site's previous chats by key. When its detail has already been
    ''' received it is shown at once; otherwise the detail is requested from the server and the
    ''' selected row is kept in view. An unknown key does nothing.
    ''' </summary>
    Private Sub PreviousChatClicked(ChatUID As String)

        Try

            Dim ThisChat = ThisSite.PreviousChats(ChatUID)

            If ThisChat Is Nothing Then

                Exit Sub

            End If

            If ThisChat.ChatDetailReceived Then

                UpdatePreviousChat(ThisChat)

            Else

                WhosOn.GetPreviousChat(ThisSite, ThisChat)

                ListPreviousChats.UpdateLayout()

                ListPreviousChats.ScrollIntoView(ListPreviousChats.SelectedItem)

            End If

        Catch ex As Exception

            SystemError("SiteControl.PreviousChatClicked")

        End Try

    End Sub

    ''' <summary>
    ''' Finds the search result with this key by a linear scan; with duplicate keys the last match
    ''' wins. It then shows the result or requests its detail, as PreviousChatClicked does.
    ''' </summary>
    Private Sub SearchedChatClicked(ChatUID As String)

        Try

            Dim ThisChat As clsPreviousChat = Nothing

            For Each MyChat In ThisSite.ChatSearchResults

                If MyChat.ChatUID = ChatUID Then

                    ThisChat = MyChat

                End If

            Next

            If ThisChat Is Nothing Then

                Exit Sub

            End If

            If ThisChat.ChatDetailReceived Then

                UpdateSearchedChat(ThisChat)

            Else

                WhosOn.GetPreviousChat(ThisSite, ThisChat)

                ListSearchedChats.UpdateLayout()

                ListSearchedChats.ScrollIntoView(ListSearchedChats.SelectedItem)

            End If

        Catch ex As Exception

            SystemError("SiteControl.SearchedChatClicked")

        End Try

    End Sub

    ''' <summary>
    ''' Stores the chosen department, with the "all" item mapping to no filter, and rebuilds the
    ''' tab. Changes are ignored while the combos are being refilled; the four handlers below follow
    ''' the same pattern for their filters.
    ''' </summary>
    Private Sub CmboShowChatsDept_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmboShowChatsDept.SelectionChanged

        If Not WhileFilling Then

            Dim ThisItem As ComboBoxItem
            ThisItem = CmboShowChatsDept.SelectedItem

            If ThisItem IsNot Nothing Then

                PreviousChatsSelectedDepartment = ThisItem.Tag.ToString

                If PreviousChatsSelectedDepartment = "all" Then

                    PreviousChatsSelectedDepartment = ""

                End If

                UpdatePreviousChatsView()

            End If

        End If

    End Sub

    Private Sub CmboShowChatsOperator_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmboShowChatsOperator.SelectionChanged

        If Not WhileFilling Then

            Dim ThisItem As ComboBoxItem
            ThisItem = CmboShowChatsOperator.SelectedItem

            If ThisItem IsNot Nothing Then

                PreviousChatsSelectedOperator = ThisItem.Tag.ToString

                If PreviousChatsSelectedOperator = "all" Then

                    PreviousChatsSelectedOperator = ""

                End If

                UpdatePreviousChatsView()


            End If

        End If

    End Sub

    Private Sub CmboShowChatsName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmboShowChatsName.SelectionChanged

        If Not WhileFilling Then

            Dim ThisItem As ComboBoxItem
            ThisItem = CmboShowChatsName.SelectedItem

            If ThisItem IsNot Nothing Then

                PreviousChatsSelectedName = ThisItem.Tag.ToString

                If PreviousChatsSelectedName = "all" Then

                    PreviousChatsSelectedName = ""

                End If

                UpdatePreviousChatsView()

            End If

        End If

    End Sub

    Private Sub CmboShowChatsRating_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmboShowChatsRating.SelectionChanged

        If Not WhileFilling Then

            Dim ThisItem As ComboBoxItem
            ThisItem = CmboShowChatsRating.SelectedItem

            If ThisItem IsNot Nothing Then

                PreviousChatsSelectedRating = ThisItem.Tag.ToString

                If PreviousChatsSelectedRating = "all" Then

                    PreviousChatsSelectedRating = ""

                End If

                UpdatePreviousChatsView()

            End If

        End If

    End Sub

    Private Sub CmboShowChatsSentiment_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmboShowChatsSentiment.SelectionChanged

        If Not WhileFilling Then

            Dim ThisItem As ComboBoxItem
            ThisItem = CmboShowChatsSentiment.SelectedItem

            If ThisItem IsNot Nothing Then

                PreviousChatsSelectedSentiment = ThisItem.Tag.ToString

                If PreviousChatsSelectedSentiment = "all" Then

                    PreviousChatsSelectedSentiment = ""

                End If

                UpdatePreviousChatsView()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows a message box and returns True when the answer is Yes or Cancel. With ShowYesNo False
    ''' it is an information box with only OK, which returns False. Any error also returns False.
    ''' </summary>
    Private Function AskForConfirmation(Heading As String, Message As String, Optional ShowYesNo As Boolean = True) As Boolean

        Try

            Dim Result As MessageBoxResult
            Dim ThisButton As MessageBoxButton
            Dim ThisImage As MessageBoxImage

            Dim TakeAction As Boolean = False
            Dim DefaultResult As MessageBoxResult

            If Not ShowYesNo Then

                ThisImage = MessageBoxImage.Information
                ThisButton = MessageBoxButton.OK
                DefaultResult = MessageBoxResult.OK

            Else

                ThisImage = MessageBoxImage.Question
                ThisButton = MessageBoxButton.YesNo
                DefaultResult = MessageBoxResult.Yes

            End If

            Result = MessageBox.Show(Message, Heading, ThisButton, ThisImage, DefaultResult)

            If Result = MessageBoxResult.Cancel Or Result = MessageBoxResult.Yes Then

                TakeAction = True

            End If

            Return TakeAction

        Catch ex As Exception

            Return False

        End Try

    End Function

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged

        On Error Resume Next

        ChatSearchTerm = txtSearch.Text

    End Sub

    ''' <summary>
    ''' Enter in the search box starts the same search as the button.
    ''' </summary>
    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyDown

        If e.Key = Key.Enter Or e.Key = Key.Return Then

            DoChatSearch()

        End If

    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click

        Try

            DoChatSearch()

        Catch ex As Exception

            SystemError("SiteControl.btnSearh")

        End Try

    End Sub

    ''' <summary>
    ''' The search button is disabled while a search for this site is running, and also when there
    ''' is no site.
    ''' </summary>
    ReadOnly Property SearchEnabled As Boolean

        Get

            If ThisSite IsNot Nothing Then

                Return Not ThisSite.ChatSearchRunning

            Else

                Return False

            End If

        End Get

    End Property

    ReadOnly Property SearchRunningVisibility As Visibility

        Get

            If ThisSite IsNot Nothing AndAlso ThisSite.ChatSearchRunning Then

                Return Visibility.Visible

            Else

                Return Visibility.Collapsed

            End If

        End Get

    End Property

    ''' <summary>
    ''' Busy indicator for the previous chats request started by GetPreviousChats.
    ''' </summary>
    ReadOnly Property PreviousChatsRunningVisibility As Visibility

        Get

            If ThisSite IsNot Nothing AndAlso ThisSite.ChatSearchRunningPrevious Then

                Return Visibility.Visible

            Else

                Return Visibility.Collapsed

            End If

        End Get

    End Property

    ''' <summary>
    ''' Starts a server search for ChatSearchTerm over the period chosen in cmboSearchPeriod.
    ''' Existing results are cleared and the grid is hidden until ResizeColTimer shows it again. The
    ''' search is skipped with no site or while one is running, and a False return from ChatSearch
    ''' shows an information box. SearchedChats and ViewSearchedChats must exist from an earlier
    ''' UpdateChatSearchView.
    ''' </summary>
    Private Sub DoChatSearch()

        Try

            If ThisSite Is Nothing Then

                Exit Sub

            End If

            If ThisSite.ChatSearchRunning Then

                Exit Sub

            End If

            Dim FromDate As Date
            Dim ToDate As Date

            SearchedChats.Clear()
            ViewSearchedChats.Refresh()
            FlexGridChatSearch.Visibility = Visibility.Hidden

            ' Period bounds are taken from the site's clock, so "today" follows
            ' ThisSite.SiteCurrentTime.
            Select Case cmboSearchPeriod.SelectedIndex

                Case 0  ' Today

                    FromDate = ThisSite.SiteCurrentTime.Date
                    ToDate = FromDate

                Case 1  ' Yesterday

                    FromDate = ThisSite.SiteCurrentTime.Date.AddDays(-1)
                    ToDate = FromDate

                ' Monday to Sunday: WeekendingDate gives the coming Sunday, and the start is six
                ' days before it.
                Case 2 ' Current week

                    ToDate = WeekendingDate(ThisSite.SiteCurrentTime.Date)
                    FromDate = ToDate.AddDays(-6)

                Case 3 ' Current Month

                    FromDate = DateSerial(ThisSite.SiteCurrentTime.Date.Year, ThisSite.SiteCurrentTime.Date.Month, 1)
                    ToDate = ThisSite.SiteCurrentTime.Date

                ' The whole previous month, from the first of last month to the day before the
                ' first of this month, so the date arithmetic handles month lengths.
                Case 4 ' Last Month

                    FromDate = DateSerial(ThisSite.SiteCurrentTime.Date.Year, ThisSite.SiteCurrentTime.Date.Month, 1)
                    FromDate = FromDate.AddMonths(-1)
                    ToDate = DateSerial(ThisSite.SiteCurrentTime.Date.Year, ThisSite.SiteCurrentTime.Date.Month, 1)
                    ToDate = ToDate.AddDays(-1)

                Case 5  ' This year

                    FromDate = DateSerial(ThisSite.SiteCurrentTime.Date.Year, 1, 1)
                    ToDate = ThisSite.SiteCurrentTime.Date

                ' A fixed early start date up to the site's today.
                Case 6  'Ever

                    FromDate = DateSerial(2000, 1, 1)
                    ToDate = ThisSite.SiteCurrentTime.Date

                ' Custom range from the two pickers. A start equal to the local today is replaced
                ' by the site's today, and the end is set to that same day whatever end was
                ' picked.
                Case 7 ' Date Range

                    FromDate = txtSearchDate.SelectedDate.Value.Date
                    ToDate = txtSearchEndDate.SelectedDate.Value.Date

                    If FromDate.Date = Now.Date Then

                        FromDate = ThisSite.SiteCurrentTime.Date
                        ToDate = FromDate

                    End If

            End Select

            ' A False return means the search could not be sent; the message box only informs, and
            ' its answer is ignored.
            If Not WhosOn.ChatSearch(ThisSite, FromDate, ToDate, ChatSearchTerm) Then

                AskForConfirmation(DefaultTextStrings.Search, "Could not perform search. Check web services are configured.", False)

            End If

            FirePropertyChanged("HeaderSearch")
            FirePropertyChanged("SearchEnabled")
            FirePropertyChanged("SearchRunningVisibility")

        Catch ex As Exception

            SystemError("SiteControl.DoChatSearch")

        End Try

    End Sub

    ''' <summary>
    ''' Returns the Sunday that ends the week containing DateInWeek, counting Sunday as day 1. A
    ''' Sunday is returned unchanged, while a Wednesday (Weekday 4) gets 8 - 4 = 4 days added and
    ''' lands on the Sunday after it.
    ''' </summary>
    Private Function WeekendingDate(DateInWeek As Date) As Date

        Try

            If Weekday(DateInWeek) = 1 Then

                Return DateInWeek

            End If

            Dim DaysDiff As Integer = 8 - Weekday(DateInWeek)

            If DaysDiff < 0 Then

                DaysDiff += 7

            End If

            Return DateAdd("d", DaysDiff, DateInWeek)

        Catch

            Return DateInWeek

        End Try

    End Function

    ''' <summary>
    ''' Flips this site's stored grid preference and rebinds the previous chats to match.
    ''' </summary>
    Private Sub btnPreviousChatsGridView_Click(sender As Object, e As RoutedEventArgs)

        Try

            ThisSite.PreviousChatsGridView = Not ThisSite.PreviousChatsGridView

            SetPreviousChatsGridView()


        Catch ex As Exception

            SystemError("SiteControl.btnPreviousChatsGridView")

        End Try

    End Sub

    ''' <summary>
    ''' The tag panel shows only when tag totals exist and at least one tag is counted.
    ''' </summary>
    ReadOnly Property TagsVisibility As Visibility

        Get

            Try

                If PreviousChatsTagTotals IsNot Nothing AndAlso PreviousChatsTagTotals.CountTags > 0 Then

                    Return Visibility.Visible

                End If

                Return Visibility.Collapsed

            Catch ex As Exception
                Return Visibility.Collapsed
            End Try

        End Get

    End Property

    ReadOnly Property ShowChatsChannelIsVisible As Visibility

        Get

            If AnyChannelChats Then

                Return Visibility.Visible

            Else

                Return Visibility.Collapsed

            End If

        End Get

    End Property

    ''' <summary>
    ''' Binds the shared previous chats view to exactly one of the two controls. Grid mode clears
    ''' the card list's source, binds the grid if it is not already bound and selects the grid tab,
    ''' while card mode does the reverse. The toggle button's symbol changes with the mode.
    ''' </summary>
    Private Sub SetPreviousChatsGridView()

        Try

            If ThisSite.PreviousChatsGridView Then

                ' Detaching the card list first means only one control is bound to the shared view
                ' at a time.
                ListPreviousChats.ItemsSource = Nothing
                btnPreviousChatsGridView.Content = ChrW(Convert.ToInt32("f009", 16))

                If FlexGridPreviousChats.ItemsSource Is Nothing Then

                    FlexGridPreviousChats.ItemsSource = ViewPreviousChats

                End If

                TabPreviousChatsGrid.IsSelected = True

                AutoSizeCols(FlexGridPreviousChats)

            Else

                btnPreviousChatsGridView.Content = ChrW(Convert.ToInt32("f03a", 16))

                If ListPreviousChats.ItemsSource Is Nothing Then

                    ListPreviousChats.ItemsSource = ViewPreviousChats

                End If

                FlexGridPreviousChats.ItemsSource = Nothing

                TabPreviousChatsCard.IsSelected = True


            End If

            ListPreviousChats.Tag = IIf(ThisSite.PreviousChatsGridView, "ListView", "GridView")

            FirePropertyChanged("TagsVisibility")


        Catch ex As Exception

            SystemError("SiteControl.SetPreviousChatsGridView")

        End Try

    End Sub

    ''' <summary>
    ''' Search counterpart of btnPreviousChatsGridView_Click.
    ''' </summary>
    Private Sub btnChatSearchGridView_Click(sender As Object, e As RoutedEventArgs)

        Try

            ThisSite.ChatSearchGridView = Not ThisSite.ChatSearchGridView

            SetSearchedChatsGridView()


        Catch ex As Exception

            SystemError("SiteControl.btnPreviousChatsGridView")

        End Try

    End Sub

    ''' <summary>
    ''' Search counterpart of SetPreviousChatsGridView. The wrap-up column is shown only on 19
    ''' servers, set when the grid is first bound, and column sizing waits for ResizeColTimer.
    ''' </summary>
    Private Sub SetSearchedChatsGridView()

        Try

            If ThisSite.ChatSearchGridView Then

                ListSearchedChats.ItemsSource = Nothing
                btnChatSearchGridView.Content = ChrW(Convert.ToInt32("f009", 16))

                If FlexGridChatSearch.ItemsSource Is Nothing Then

                    FlexGridChatSearch.ItemsSource = ViewSearchedChats
                    FlexGridChatSearch.Columns("colWrapUp").Visible = WhosOnIs19Server

                End If

                TabChatSearchGrid.IsSelected = True

                ResizeColTimer.Start()

            Else

                btnChatSearchGridView.Content = ChrW(Convert.ToInt32("f03a", 16))

                If ListSearchedChats.ItemsSource Is Nothing Then

                    ListSearchedChats.ItemsSource = ViewSearchedChats

                End If

                FlexGridChatSearch.ItemsSource = Nothing

                TabChatSearchCard.IsSelected = True

            End If

            ListSearchedChats.Tag = IIf(ThisSite.ChatSearchGridView, "ListView", "GridView")

        Catch ex As Exception

            SystemError("SiteControl.SetSearchedChatsGridView")

        End Try

    End Sub

    ''' <summary>
    ''' Exports only the viewing date's chats, and does nothing when the site holds no previous
    ''' chats at all.
    ''' </summary>
    Private Sub btnPreviousChatExport_Click(sender As Object, e As RoutedEventArgs)

        Try

            If ThisSite Is Nothing Then

                Exit Sub

            End If

            If ThisSite.PreviousChats.Count = 0 Then

                Exit Sub

            End If

            Dim ThisList As List(Of clsPreviousChat) = ThisSite.PreviousChats.ToListForDay(ViewingDate)

            ExportPreviousChats(ThisList)


        Catch ex As Exception

            SystemError("SiteControl.btnPreviousChatExport")

        End Try

    End Sub

    ''' <summary>
    ''' Exports the current search results, which adds the transcript column.
    ''' </summary>
    Private Sub btnChatSearchChatExport_Click(sender As Object, e As RoutedEventArgs)

        Try

            If ThisSite Is Nothing Then

                Exit Sub

            End If

            If ThisSite.ChatSearchResults.Count = 0 Then

                Exit Sub

            End If

            ExportPreviousChats(ThisSite.ChatSearchResults, True)


        Catch ex As Exception

            SystemError("SiteControl.btnChatSearchChatExport")

        End Try

    End Sub

    ''' <summary>
    ''' Writes chats to an .xlsx file the user chooses: a bold title row merged over the 20 main
    ''' columns, an optional search-term row and a bold header row. After those comes one row per
    ''' included chat, and the saved file is then opened with its default program. The default name
    ''' joins the tab name with underscores, the site's file-safe domain, and the day or searched
    ''' range as yyyy-MM-dd. Cancelling the dialog ends without writing anything.
    ''' </summary>
    Private Sub ExportPreviousChats(ChatList As List(Of clsPreviousChat), Optional IsSearch As Boolean = False)


        Try

            Dim sfd As New Microsoft.Win32.SaveFileDialog
            Dim DefaultFileName As String
            Dim FileName As String

            If Not IsSearch Then

                DefaultFileName = Globals.TextString("lblTabSitePreviousChats", "Previous Chats").Replace(" ", "_")

            Else

                DefaultFileName = Globals.TextString("lblTabChatSearch", "Search Chats").Replace(" ", "_")

            End If

            DefaultFileName = DefaultFileName & "_" & ThisSite.DomainForFile & "_" & IIf(Not IsSearch, ViewingDate.ToString("yyyy-MM-dd"), ThisSite.ChatSearchLastFromDate.ToString("yyyy-MM-dd") & "-" & ThisSite.ChatSearchLastToDate.ToString("yyyy-MM-dd")).ToString & ".xlsx"

            sfd.Filter = "Excel File (*.xlsx)|*.xlsx"

            sfd.FileName = DefaultFileName

            ' ShowDialog returns a nullable Boolean, and only True carries on.
            If sfd.ShowDialog() Then


                FileName = sfd.FileName

                If FileName.Length = 0 Then

                    Exit Sub

                End If

            Else

                Exit Sub

            End If

            ' The spreadsheet library needs its license set before any workbook is created.
            SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")

            Dim ThisDoc As New ExcelFile
            Dim Ws As ExcelWorksheet = ThisDoc.Worksheets.Add(Globals.TextString("lblTabSitePreviousChats", "Previous Chats").Replace(" ", "_"))

            Dim HeaderText As String = Globals.TextString("lblTabSitePreviousChats", "Previous Chats") & "   " & ThisSite.SiteName & " (" & ThisSite.Domain & ") " & IIf(Not IsSearch, ViewingDate.ToLongDateString, ThisSite.ChatSearchLastFromDate.ToLongDateString & " - " & ThisSite.ChatSearchLastToDate.ToLongDateString).ToString

            Ws.Cells(0, 0).Value = HeaderText
            Ws.Cells(0, 0).Style.Font.Weight = 700
            Ws.Cells(0, 0).Style.HorizontalAlignment = HorizontalAlignmentStyle.Left

            ' The title cell spans columns 0 to 19, one per main data column.
            Ws.Cells.GetSubrangeAbsolute(0, 0, 0, 19).Merged = True

            ' Headers go on row 2, or row 3 when a search-term row is added, and data starts on
            ' the next row; row and column indexes are zero-based.
            Dim RowNo As Integer = 2

            If IsSearch AndAlso ThisSite.ChatSearchLastSearchTerm.Length > 0 Then

                Ws.Cells(1, 0).Value = Globals.TextString("lblContaining", "Containing") & ":" & Chr(34) & ThisSite.ChatSearchLastSearchTerm & Chr(34)

                Ws.Cells(1, 0).Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
                Ws.Cells.GetSubrangeAbsolute(1, 0, 1, 17).Merged = True
                RowNo += 1

            End If

            ' For AddCol, Align 1 right-aligns and 2 centres the whole column, so the data cells
            ' below it inherit the alignment.
            AddCol(Ws, RowNo, 0, Globals.TextString("lblVisitorName", "Visitor Name"), 30)
            AddCol(Ws, RowNo, 1, Globals.TextString("lblStarted", "Started"), 20, 2)
            AddCol(Ws, RowNo, 2, Globals.TextString("lblFinished", "Finished"), 20, 2)
            AddCol(Ws, RowNo, 3, Globals.TextString("lblWaited", "Waited"), 9, 1)
            AddCol(Ws, RowNo, 4, Globals.TextString("lblChattedFor", "Chatted For"), 10, 1)
            AddCol(Ws, RowNo, 5, Globals.TextString("txtChatTakenBy", "Taken By"), 30)

            AddCol(Ws, RowNo, 6, Globals.TextString("lblSkills", "Skills"), 25)
            AddCol(Ws, RowNo, 7, Globals.TextString("lblWrapUp", "Wrap Up"), 20)
            AddCol(Ws, RowNo, 8, Globals.TextString("lblTags", "Tags"), 20)


            AddCol(Ws, RowNo, 9, Globals.TextString("lblRating", "Rating"), 6, 1)

            AddCol(Ws, RowNo, 10, Globals.TextString("lblSentiment", "Sentiment"), 10, 1)
            AddCol(Ws, RowNo, 11, Globals.TextString("lblLanguage", "Language"), 10)

            AddCol(Ws, RowNo, 12, Globals.TextString("txtMissed", "Missed"), 9, 2)
            AddCol(Ws, RowNo, 13, Globals.TextString("txtCallBack", "Call Back"), 9, 2)
            AddCol(Ws, RowNo, 14, Globals.TextString("lblMissedSeen", "Missed Chat Seen"), 16, 2)
            AddCol(Ws, RowNo, 15, Globals.TextString("lblMissedSeenBy", "Responded To By"), 30)
            AddCol(Ws, RowNo, 16, Globals.TextString("lblEmailAddress", "Email Address"), 30)
            AddCol(Ws, RowNo, 17, Globals.TextString("lblPhone", "Phone"), 30)
            AddCol(Ws, RowNo, 18, Globals.TextString("lblTabSiteSummary", "Summary"), 50)
            AddCol(Ws, RowNo, 19, Globals.TextString("lblLocation", "Location"), 30)

            ' Only search exports get column 20, which holds a transcript link.
            If IsSearch Then

                AddCol(Ws, RowNo, 20, Globals.TextString("txtTranscriptURL", "Transcript URL"), 30)

            End If

            RowNo += 1

            Dim MissedSeenByName As String = ""
            Dim IncludeThisChat As Boolean

            For Each ThisChat In ChatList

                ' In day exports, users without report rights get only chats whose taken-by names
                ' include their own, matching what the tab shows them. Search exports include
                ' every result.
                If Not IsSearch Then

                    If MyConnectedUser.Rights.CanViewReports Then

                        IncludeThisChat = True

                    Else

                        IncludeThisChat = ThisChat.ContainsTakenByName(MyConnectedUser.MyName)


                    End If

                Else

                    IncludeThisChat = True

                End If

                If IncludeThisChat Then


                    ' Shows the full name of the user who handled a missed chat when the server's
                    ' user list knows that username, and the raw username otherwise.
                    MissedSeenByName = ThisChat.MissedSeenByUserName

                    If ThisChat.MissedSeenByUserName.Length > 0 Then

                        Dim MissedUser = WhosOn.Users.UserForUsername(ThisChat.MissedSeenByUserName)

                        If MissedUser IsNot Nothing Then

                            MissedSeenByName = MissedUser.FullName

                        End If

                    End If


                    Ws.Cells(RowNo, 0).Value = ThisChat.VisitorName

                    Ws.Cells(RowNo, 1).Value = ThisChat.StartDate
                    Ws.Cells(RowNo, 2).Value = ThisChat.EndDate
                    Ws.Cells(RowNo, 3).Value = ThisChat.WaitedForDuration
                    Ws.Cells(RowNo, 4).Value = ThisChat.ChattedForDuration

                    ' Taken By is left blank for missed chats and for missed chats already seen.
                    Ws.Cells(RowNo, 5).Value = IIf(Not ThisChat.Missed And Not ThisChat.MissedSeen, ThisChat.TakenByUser, "")
                    Ws.Cells(RowNo, 6).Value = ThisChat.DepartmentAndSkills

                    Ws.Cells(RowNo, 7).Value = ThisChat.WrapUpValue
                    Ws.Cells(RowNo, 8).Value = ThisChat.TagsValue

                    Ws.Cells(RowNo, 9).Value = IIf(ThisChat.Rating > 0, ThisChat.Rating, 0)
                    Ws.Cells(RowNo, 10).Value = ThisChat.SentimentScore
                    Ws.Cells(RowNo, 11).Value = ThisChat.Language

                    ' A chat counts as missed here if it was missed or is a missed chat already
                    ' seen.
                    Ws.Cells(RowNo, 12).Value = ThisChat.Missed Or ThisChat.MissedSeen
                    Ws.Cells(RowNo, 13).Value = ThisChat.MissedWantsCallback
                    Ws.Cells(RowNo, 14).Value = ThisChat.MissedSeen
                    Ws.Cells(RowNo, 15).Value = MissedSeenByName

                    Ws.Cells(RowNo, 16).Value = ThisChat.ContactEmail
                    Ws.Cells(RowNo, 17).Value = ThisChat.ContactTelephone

                    ' The Summary column prefers the visitor's message text and falls back to the
                    ' chat summary.
                    If ThisChat.MessageText.Length > 0 Then

                        Ws.Cells(RowNo, 18).Value = ThisChat.MessageText

                    Else

                        Ws.Cells(RowNo, 18).Value = ThisChat.Summary

                    End If

                    Ws.Cells(RowNo, 18).Style.WrapText = False

                    Ws.Cells(RowNo, 19).Value = ThisChat.Location
                    Ws.Cells(RowNo, 19).Style.WrapText = False

                    ' The link cell gets an external hyperlink to the same URL, styled blue and
                    ' underlined.
                    If IsSearch Then

                        Ws.Cells(RowNo, 20).Value = ThisChat.TranscriptURL
                        Ws.Cells(RowNo, 20).Hyperlink.IsExternal = True
                        Ws.Cells(RowNo, 20).Hyperlink.Location = ThisChat.TranscriptURL
                        Ws.Cells(RowNo, 20).Style.Font.UnderlineStyle = UnderlineStyle.Single
                        Ws.Cells(RowNo, 20).Style.Font.Color = SpreadsheetColor.FromName(ColorName.Blue)

                    End If

                    RowNo += 1

                End If

            Next

            ' Wrap Up and Tags, columns 7 and 8, are hidden in search exports unless the server is
            ' a 19 server.
            If IsSearch And Not WhosOnIs19Server Then

                Ws.Columns(8).Hidden = True
                Ws.Columns(7).Hidden = True

            End If

            ThisDoc.Save(FileName)

            ' Opening the file is best effort: a failure to launch it is ignored, since the file
            ' has already been saved.
            Try

                Process.Start(FileName)

            Catch

            End Try

        Catch ex As Exception

            SystemError("SiteControl.ExportPreviousChats")

        End Try


    End Sub

    ''' <summary>
    ''' Writes a bold header cell and sets the column's width and alignment. Width is given in
    ''' characters and multiplied by 255 to reach the library's width units, so 30 becomes 7650.
    ''' </summary>
    Private Sub AddCol(Ws As ExcelWorksheet, Row As Integer, Col As Integer, Header As String, Width As Integer, Optional Align As Integer = 0)

        Try

            Ws.Cells(Row, Col).Value = Header

            Ws.Columns(Col).Width = Width * 255
            Ws.Cells(Row, Col).Style.Font.Weight = 700

            Select Case Align

                Case 1

                    Ws.Columns(Col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Right

                Case 2

                    Ws.Columns(Col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Center

            End Select

        Catch ex As Exception

            SystemError("SiteControl.AddCol")

        End Try


    End Sub

    ''' <summary>
    ''' Toggles the chart and fills it whenever it becomes visible.
    ''' </summary>
    Private Sub btnChart_Click(sender As Object, e As RoutedEventArgs)

        Try

            ChartVisible = Not ChartVisible
            FirePropertyChanged("ChartVisibility")

            If ChartVisible Then

                FillChart()


            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Creates the chart on first use, gives it a reference to this control and places it in its
    ''' host. It then points the chart at the current site and date and redraws it.
    ''' </summary>
    Private Sub FillChart()

        Try

            If ChartView Is Nothing Then

                ChartView = New SiteControlChart
                ChartView.SiteView = Me
                ContentChart.Content = ChartView

            End If

            ChartView.ThisSite = ThisSite
            ChartView.ViewingDate = ViewingDate

            ChartView.FillChart()

        Catch ex As Exception

            SystemError("SiteControl.FillChart")

        End Try

    End Sub

    ''' <summary>
    ''' Hides the chart but keeps it for the next time it is shown.
    ''' </summary>
    Public Sub CloseChart()

        ChartVisible = False

        FirePropertyChanged("ChartVisibility")

    End Sub

    Private Sub btnSelectDate_Click(sender As Object, e As RoutedEventArgs)

        dtSiteReportDate.IsDropDownOpen = Not dtSiteReportDate.IsDropDownOpen

    End Sub

    ''' <summary>
    ''' Reloads every part for ViewingDate; this handler does not itself copy the picker's date into
    ''' ViewingDate.
    ''' </summary>
    Private Sub dtSiteReportDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)

        ViewingDateUpdated()

    End Sub

    ''' <summary>
    ''' Keeps the search range valid: the end picker cannot show days before the start, and an end
    ''' before the new start is moved up to it. A comparison involving an empty date evaluates as
    ''' not true, so nothing is moved then.
    ''' </summary>
    Private Sub txtSearchDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)

        Me.txtSearchEndDate.DisplayDateStart = Me.txtSearchDate.SelectedDate

        If Me.txtSearchEndDate.SelectedDate < Me.txtSearchDate.SelectedDate Then

            Me.txtSearchEndDate.SelectedDate = Me.txtSearchDate.SelectedDate

        End If

    End Sub

    ''' <summary>
    ''' Mirror of the start-date handler: the start picker cannot show days after the end, and a
    ''' start after the new end is moved back to it.
    ''' </summary>
    Private Sub txtSearchEndDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)

        Me.txtSearchDate.DisplayDateEnd = Me.txtSearchEndDate.SelectedDate

        If Me.txtSearchDate.SelectedDate > Me.txtSearchEndDate.SelectedDate Then

            Me.txtSearchDate.SelectedDate = Me.txtSearchEndDate.SelectedDate

        End If

    End Sub

End Class
