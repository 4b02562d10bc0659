' Hosts the live visitor grid for one site and the detail pane beside it. Setting ThisSite or
' GroupByIndex rebuilds the grid through UpdateVisitorsView. That method feeds the site's visitors
' into a colVisitorsListView, shown through a CollectionView sorted by GroupSort and grouped by
' GroupHeading. Per-visitor changes arrive through UpdateVisitor and RemoveVisitor. A grid
' selection flows through VisitorClicked into either a server request via WhosOn or
' UpdateVisitorDetail. VisitDetailSelectedKey, VisitDetailVisible and SelectedVisitor are the
' shared state that ties selection, detail refreshes and CloseVisitDetail together.
Imports System.ComponentModel
Imports System.Windows.Data
Imports WhosOnClientCore
Imports C1.WPF

Public Class VisitListCurrentControl
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public WhosOn As clsServer
    ''' <summary>
    ''' Key of the visitor whose detail pane is loaded; empty means none, which is what
    ''' CloseVisitDetail restores so that the next click on the same visitor loads it again.
    ''' </summary>
    Public VisitDetailSelectedKey As String = ""
    Public VisitDetailView As New VisitDetailControl
    ''' <summary>
    ''' Backs VisitDetailVisibility; set to True by UpdateVisitorDetail and to False by
    ''' CloseVisitDetail.
    ''' </summary>
    Public VisitDetailVisible As Boolean

    ''' <summary>
    ''' Row object currently selected; UpdateVisitorsView swaps it for the row with the same key
    ''' after each rebuild.
    ''' </summary>
    Public SelectedVisitor As clsVisitorListView

    Private ReadOnly blnLoadingGrid As Boolean

    Private Visitors As colVisitorsListView
    Private ViewVisitors As CollectionView
    Private ViewGroupBy As PropertyGroupDescription

    Private CurrentSite As clsSite

    Public Sub New()
        InitializeComponent()
        ' Bindings in the XAML resolve against this control's own properties, such as
        ' VisitDetailVisibility and GroupByIndex.
        DataContext = Me
        ContentVisitDetail.Content = VisitDetailView
        ClearFlexGrid()
    End Sub

    Property ThisSite As clsSite
        Get
            Return CurrentSite
        End Get
        Set(value As clsSite)
            ' Reassigning the same site does nothing, which avoids a needless grid rebuild.
            If value Is CurrentSite Then Exit Property
            CurrentSite = value
            UpdateVisitorsView()
            FirePropertyChanged("VisitDetailVisibility")
        End Set
    End Property
    Private Sub ClearFlexGrid()
        ' Each grid setting below is applied independently; a failure in one is skipped and the
        ' rest still run.
        On Error Resume Next

        With FlexGridData
            .RowHeaders.Rows.Clear()
            .RowHeaders.Columns.Clear()

            .AllowDragging = C1.WPF.FlexGrid.AllowDragging.Columns
            .AllowResizing = C1.WPF.FlexGrid.AllowResizing.Columns

            .ColumnHeaders.Rows(0).Height = 28

            .GroupHeaderConverter = New clsFlexGridVisitorsGroupHeaderConverter
            .SelectionMode = C1.WPF.FlexGrid.SelectionMode.CellRange

            If .SelectedItems IsNot Nothing Then .SelectedItems.Clear()
            .Select(0, 0)
        End With

    End Sub

    Private Sub UpdateVisitorsView()
        Try
            ' The collection, its view, the sort and the grouping are built only on the first
            ' call; later calls reuse them and just refresh the contents.
            If Visitors Is Nothing Then
                Visitors = New colVisitorsListView
                ViewVisitors = CollectionViewSource.GetDefaultView(Visitors)
                ViewGroupBy = New PropertyGroupDescription("GroupHeading")

                ' Rows are ordered by GroupSort, which colVisitorsListView.UpdateVisitor fills
                ' from the visitor's Number. They are grouped by GroupHeading, whose text depends
                ' on the site's ShowVisitorsGroupBy.
                Dim mySortDescription As New ComponentModel.SortDescription("GroupSort", ComponentModel.ListSortDirection.Ascending)
                ViewVisitors.SortDescriptions.Add(mySortDescription)

                ViewVisitors.GroupDescriptions.Add(ViewGroupBy)

                FlexGridData.ItemsSource = ViewVisitors
            End If

            ' A grouping setting of 0 hides the group header rows; any positive value shows them
            ' above their rows.
            If ThisSite.ShowVisitorsGroupBy > 0 Then
                FlexGridData.GroupRowPosition = C1.WPF.FlexGrid.GroupRowPosition.AboveData
            Else
                FlexGridData.GroupRowPosition = C1.WPF.FlexGrid.GroupRowPosition.None
            End If

            ' Update raises no collection-change events while it runs, so the Refresh on the next
            ' step is what makes the view pick up added and removed rows.
            Visitors.Update(ThisSite.Visitors)

            ViewVisitors.Refresh()

            FirePropertyChanged("GroupByIndex")

            ' Re-find the selection by key. If that visitor no longer has a row, the lookup gives
            ' Nothing, so the selection is cleared and an open detail pane is closed.
            If SelectedVisitor IsNot Nothing Then
                SelectedVisitor = Visitors.FindVisitor(SelectedVisitor.Key)
            End If

            If SelectedVisitor IsNot Nothing Then
                ' Setting this raises SelectedItemChanged with the same object, which the handler
                ' ignores because it equals SelectedVisitor.
                FlexGridData.SelectedItem = SelectedVisitor
            Else
                FlexGridData.SelectedItems.Clear()
                If VisitDetailVisible Then CloseVisitDetail()
            End If

        Catch
            SystemError("SiteControl.UpdateVisitorsView", "")
        End Try
    End Sub

    Public Sub UpdateVisitor(ThisVisitor As clsVisitor)
        Try
            Visitors.UpdateVisitor(ThisVisitor)

            ' Only refresh the detail pane when it is open on this visitor; the grid row is
            ' updated either way.
            If VisitDetailSelectedKey = ThisVisitor.GridKey And VisitDetailVisible Then
                UpdateVisitorDetail(ThisVisitor)
            End If
        Catch
            SystemError("SiteControl.UpdateVisitor", "")
        End Try
    End Sub

    Public Sub RemoveVisitor(GridKey As String)
        On Error Resume Next

        Visitors.RemoveVisitor(GridKey)

        ' The detail pane closes only when some visitor is selected and the removed key is the one
        ' whose detail is loaded.
        If SelectedVisitor IsNot Nothing Then
            If SelectedVisitor.Key = GridKey Then SelectedVisitor = Nothing
            If GridKey = VisitDetailSelectedKey Then CloseVisitDetail()
        End If

    End Sub

    Public ReadOnly Property CornerRadius() As Integer
        Get
            Return Globals.MyTheme.CornerRadius
        End Get
    End Property

    ''' <summary>
    ''' Indexes the site's ShowVisitorsGroupBy setting; it reads 0 when there is no site, and writes
    ''' are ignored then.
    ''' </summary>
    Property GroupByIndex As Integer
        Get
            If ThisSite IsNot Nothing Then
                Return ThisSite.ShowVisitorsGroupBy
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If ThisSite IsNot Nothing Then
                ' Changing the value rebuilds the grid so that every row's GroupHeading is
                ' recomputed under the new grouping.
                If value <> ThisSite.ShowVisitorsGroupBy Then
                    ThisSite.ShowVisitorsGroupBy = value
                    UpdateVisitorsView()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property VisitDetailVisibility As Windows.Visibility
        Get
            If VisitDetailVisible Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Exceptions from event handlers are swallowed here, so a failing binding cannot break the
    ''' caller.
    ''' </summary>
    Public Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch

        End Try
    End Sub

    Private Sub FlexGridData_SelectedItemChanged(sender As Object, e As EventArgs) Handles FlexGridData.SelectedItemChanged
        Try
            Dim ClickedVisitor As clsVisitorListView = FlexGridData.SelectedItem

            ' An empty selection leaves the current detail pane in place; reselecting the same row
            ' object also does nothing.
            If ClickedVisitor Is Nothing Then Exit Sub

            If ClickedVisitor Is SelectedVisitor Then Exit Sub

            SelectedVisitor = ClickedVisitor

            VisitorClicked()


        Catch

        End Try
    End Sub

    Private Sub VisitorClicked()
        Try
            If SelectedVisitor Is Nothing Then Exit Sub

            ' A visitor whose detail is already loaded is not reloaded.
            If SelectedVisitor.Key = VisitDetailSelectedKey Then Exit Sub

            VisitDetailSelectedKey = SelectedVisitor.Key

            ' The full clsVisitor is looked up by the row's key in the site's own collection; if
            ' it is missing, the method ends here with the key already recorded.
            Dim Visitor As clsVisitor = ThisSite.Visitors.Item(SelectedVisitor.Key)
            If Visitor Is Nothing Then Exit Sub

            ' Details already fetched are shown at once. Otherwise the pane is pointed at the
            ' visitor and the server is asked for them through WhosOn, which must be set
            ' beforehand.
            If Visitor.VisitDetailUpdated Then
                UpdateVisitorDetail(Visitor)
            Else
                VisitDetailView.ThisVisitor = Visitor
                WhosOn.GetVisitDetail(Visitor)
            End If
        Catch
            SystemError("SiteControl.VisitorClicked", "")
        End Try
    End Sub

    Public Sub UpdateVisitorDetail(ThisVisitor As clsVisitor)
        Try
            ' The pane's references are set before FillVisitDetail, which fills from them, and
            ' only then is the pane made visible.
            VisitDetailView.WhosOn = WhosOn
            VisitDetailView.ThisVisitor = ThisVisitor
            VisitDetailView.VisitListCurrentView = Me

            VisitDetailView.FillVisitDetail()

            VisitDetailVisible = True

            FirePropertyChanged("VisitDetailVisibility")
        Catch
            SystemError("SiteControl.UpdateVisitorDetail", "")
        End Try
    End Sub

    Public Sub CloseVisitDetail()
        ' Each reset step runs even if an earlier one fails.
        On Error Resume Next

        VisitDetailVisible = False
        VisitDetailSelectedKey = ""
        VisitDetailView.ThisVisitor = Nothing
        ' Any open invite popup in the pane is closed along with the pane.
        VisitDetailView.PopupInvite.IsOpen = False

        FirePropertyChanged("VisitDetailVisibility")
    End Sub
End Class
