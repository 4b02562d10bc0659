// Stand-in for ComponentOne's C1 FlexGrid for WPF, which can't be had here: the grid, on WPF's DataGrid.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.FlexGrid")]
[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2007/xaml/wpf", "C1.WPF.FlexGrid")]

namespace C1.WPF.FlexGrid
{
    /// <summary>
    /// A grid on WPF's DataGrid. Its items are the shown Rows; bound mode makes one Row per item of
    /// ItemsSource's collection view, with a GroupRow above each group. TopRows make a strip of
    /// cells above the DataGrid, BottomRows and the column footers one below, kept to the column
    /// widths and the horizontal scroll. It takes no template: the DataGrid is its only child.
    /// </summary>
    public class C1FlexGrid : Control
    {
        public static readonly DependencyProperty AlternatingRowBackgroundProperty =
            DataGrid.AlternatingRowBackgroundProperty.AddOwner(typeof(C1FlexGrid));

        readonly DataGrid _dg;
        readonly ListCollectionView _view;
        readonly GridPanel _cells;
        readonly DockPanel _layout = new DockPanel();
        readonly StackPanel _top = new StackPanel();
        readonly StackPanel _bottom = new StackPanel();
        readonly TranslateTransform _shift = new TranslateTransform();
        IEnumerable _itemsSource;
        CellFactory _cellFactory = new CellFactory();
        IValueConverter _groupHeaderConverter;
        DataGridHeadersVisibility _headersVisibility = DataGridHeadersVisibility.All;
        GridLinesVisibility _gridLinesVisibility = GridLinesVisibility.All;
        SelectionMode _selectionMode;
        GroupRowPosition _groupRowPosition = GroupRowPosition.AboveData;
        // Set while rows are rebuilt or a selection is made, so one event follows at the end.
        bool _quiet;
        object _lastItem;

        public C1FlexGrid()
        {
            Rows = new RowCollection(this);
            // Rows hidden with Visible = False are left out of the DataGrid.
            _view = new ListCollectionView(Rows) { Filter = row => ((Row)row).Visible };
            _dg = new DataGrid
            {
                ItemsSource = _view,
                AutoGenerateColumns = false,
                CanUserAddRows = false,
                CanUserDeleteRows = false,
                CanUserResizeRows = false,
                AlternationCount = 2,
            };
            foreach (var property in new[] { BackgroundProperty, BorderBrushProperty, BorderThicknessProperty, PaddingProperty, AlternatingRowBackgroundProperty })
            {
                _dg.SetBinding(property, new Binding(property.Name) { Source = this });
            }
            _dg.Sorting += OnSorting;
            _dg.SelectedCellsChanged += (sender, e) => OnSelectionChanged();
            _dg.ColumnReordered += (sender, e) => BuildStrips();
            _dg.AddHandler(ScrollViewer.ScrollChangedEvent, new ScrollChangedEventHandler((sender, e) => _shift.X = -e.HorizontalOffset));

            Columns = new ColumnCollection { Changed = OnColumnsChanged };
            TopRows = new RowCollection(this) { Changed = BuildStrips };
            BottomRows = new RowCollection(this) { Changed = BuildStrips };
            _cells = new GridPanel(this, Rows, Columns);
            RowHeaders = new GridPanel(this, Rows, new ColumnCollection { new Column() });
            RowHeaders.Columns.Changed = SyncHeaders;
            ColumnHeaders = new GridPanel(this, new RowCollection(this) { new Row() }, Columns);
            ColumnHeaders.Rows.Changed = SyncHeaders;
            ColumnFooters = new GridPanel(this, new RowCollection(this) { Changed = BuildStrips }, new ColumnCollection { Changed = BuildStrips });

            var top = StripHost(_top);
            var bottom = StripHost(_bottom);
            DockPanel.SetDock(top, Dock.Top);
            DockPanel.SetDock(bottom, Dock.Bottom);
            _layout.Children.Add(top);
            _layout.Children.Add(bottom);
            _layout.Children.Add(_dg);
            AddVisualChild(_layout);

            SelectionMode = SelectionMode.CellRange;
            SyncHeaders();
        }

        public event EventHandler<CellRangeEventArgs> SelectionChanged;

        public event EventHandler SelectedItemChanged;

        public event EventHandler ItemsSourceChanged;

        /// <summary>Raised after the rows are rebuilt from the collection view.</summary>
        public event EventHandler LoadedRows;

        public RowCollection Rows { get; }

        public ColumnCollection Columns { get; }

        /// <summary>Extra rows drawn above the data.</summary>
        public RowCollection TopRows { get; }

        /// <summary>Extra rows drawn below the data.</summary>
        public RowCollection BottomRows { get; }

        public GridPanel RowHeaders { get; }

        public GridPanel ColumnHeaders { get; }

        public GridPanel ColumnFooters { get; }

        /// <summary>The view of ItemsSource the rows come from; null when unbound.</summary>
        public ICollectionView CollectionView { get; private set; }

        /// <summary>Sets an unbound cell's value.</summary>
        public object this[int row, int column]
        {
            set { _cells[row, column] = value; }
        }

        public Brush AlternatingRowBackground
        {
            get { return (Brush)GetValue(AlternatingRowBackgroundProperty); }
            set { SetValue(AlternatingRowBackgroundProperty, value); }
        }

        /// <summary>The DataGrid's cells take their selected background from the highlight brushes.</summary>
        public Brush SelectionBackground
        {
            get { return _dg.Resources[SystemColors.HighlightBrushKey] as Brush; }
            set
            {
                _dg.Resources[SystemColors.HighlightBrushKey] = value;
                _dg.Resources[SystemColors.InactiveSelectionHighlightBrushKey] = value;
            }
        }

        public bool AutoGenerateColumns { get; set; } = true;

        public bool IsReadOnly
        {
            get { return _dg.IsReadOnly; }
            set { _dg.IsReadOnly = value; }
        }

        public bool AllowSorting
        {
            get { return _dg.CanUserSortColumns; }
            set { _dg.CanUserSortColumns = value; }
        }

        public AllowDragging AllowDragging
        {
            get { return _dg.CanUserReorderColumns ? AllowDragging.Columns : AllowDragging.None; }
            set { _dg.CanUserReorderColumns = value == AllowDragging.Columns; }
        }

        public AllowResizing AllowResizing
        {
            get { return _dg.CanUserResizeColumns ? AllowResizing.Columns : AllowResizing.None; }
            set { _dg.CanUserResizeColumns = value == AllowResizing.Columns; }
        }

        /// <summary>Kept only: the DataGrid has one header row, so there is nothing to merge.</summary>
        public AllowMerging AllowMerging { get; set; }

        /// <summary>Kept only: the DataGrid's Enter already moves down.</summary>
        public KeyAction KeyActionEnter { get; set; } = KeyAction.MoveDown;

        /// <summary>Kept only: the DataGrid's Tab is WPF's own focus navigation.</summary>
        public KeyAction KeyActionTab { get; set; }

        /// <summary>Kept only: cells here are not edited.</summary>
        public CommitEditing CommitEditing { get; set; }

        /// <summary>Row headers show only while RowHeaders has columns, column headers while ColumnHeaders has rows.</summary>
        public DataGridHeadersVisibility HeadersVisibility
        {
            get { return _headersVisibility; }
            set
            {
                _headersVisibility = value;
                SyncHeaders();
            }
        }

        public GridLinesVisibility GridLinesVisibility
        {
            get { return _gridLinesVisibility; }
            set
            {
                _gridLinesVisibility = value;
                _dg.GridLinesVisibility = value == GridLinesVisibility.None ? DataGridGridLinesVisibility.None : DataGridGridLinesVisibility.All;
            }
        }

        public SelectionMode SelectionMode
        {
            get { return _selectionMode; }
            set
            {
                _selectionMode = value;
                _dg.SelectionUnit = DataGridSelectionUnit.Cell;
                _dg.SelectionMode = value == SelectionMode.Cell ? DataGridSelectionMode.Single : DataGridSelectionMode.Extended;
            }
        }

        public CellFactory CellFactory
        {
            get { return _cellFactory; }
            set
            {
                _cellFactory = value ?? new CellFactory();
                RefreshView();
            }
        }

        /// <summary>Makes a group row's header from the group's name, with the GroupRow as parameter.</summary>
        public IValueConverter GroupHeaderConverter
        {
            get { return _groupHeaderConverter; }
            set
            {
                _groupHeaderConverter = value;
                RefreshView();
            }
        }

        /// <summary>None leaves the group rows out; the view stays grouped.</summary>
        public GroupRowPosition GroupRowPosition
        {
            get { return _groupRowPosition; }
            set
            {
                _groupRowPosition = value;
                if (CollectionView != null)
                {
                    LoadRows();
                }
            }
        }

        public IEnumerable ItemsSource
        {
            get { return _itemsSource; }
            set
            {
                if (CollectionView != null)
                {
                    CollectionView.CollectionChanged -= OnViewChanged;
                }
                _itemsSource = value;
                CollectionView = value == null ? null : value as ICollectionView ?? CollectionViewSource.GetDefaultView(value);
                if (CollectionView != null)
                {
                    CollectionView.CollectionChanged += OnViewChanged;
                }
                if (AutoGenerateColumns)
                {
                    GenerateColumns();
                }
                LoadRows();
                ItemsSourceChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>The data item of the first selected cell's row; null for none or a group row.</summary>
        public object SelectedItem
        {
            get { return _dg.SelectedCells.Count > 0 ? (_dg.SelectedCells[0].Item as Row)?.DataItem : null; }
            set
            {
                var index = value == null ? -1 : Rows.IndexOf(Rows.FirstOrDefault(row => Equals(row.DataItem, value)));
                if (index < 0)
                {
                    _dg.SelectedCells.Clear();
                }
                else
                {
                    Select(index, 0, index, Columns.Count - 1, true);
                }
            }
        }

        /// <summary>The data items of the selected cells; clearing the list clears the selection.</summary>
        public IList SelectedItems => new SelectedItemList(_dg, _dg.SelectedCells.Select(cell => (cell.Item as Row)?.DataItem).Where(item => item != null).Distinct());

        public void Select(int row, int column)
        {
            Select(row, column, row, column, true);
        }

        /// <summary>Selects the cells from (r1, c1) to (r2, c2); a single-cell mode takes only the first.</summary>
        public void Select(int r1, int c1, int r2, int c2, bool scrollIntoView)
        {
            var quiet = _quiet;
            _quiet = true;
            try
            {
                _dg.SelectedCells.Clear();
                if (r1 < 0 || r1 >= Rows.Count || c1 < 0 || c1 >= Columns.Count || !Rows[r1].Visible)
                {
                    return;
                }
                for (var r = r1; r <= Math.Min(r2, Rows.Count - 1); r++)
                {
                    for (var c = c1; c <= Math.Min(c2, Columns.Count - 1); c++)
                    {
                        if (Rows[r].Visible && (_dg.SelectionMode == DataGridSelectionMode.Extended || _dg.SelectedCells.Count == 0))
                        {
                            _dg.SelectedCells.Add(new DataGridCellInfo(Rows[r], Columns[c]));
                        }
                    }
                }
                _dg.CurrentCell = new DataGridCellInfo(Rows[r1], Columns[c1]);
                if (scrollIntoView)
                {
                    _dg.ScrollIntoView(Rows[r1], Columns[c1]);
                }
            }
            finally
            {
                _quiet = quiet;
                OnSelectionChanged();
            }
        }

        /// <summary>
        /// Sizes columns c1 to c2 to their content, plus extraSpace. The sizes are measured once the
        /// grid is laid out; before that the columns are left on Auto.
        /// </summary>
        public void AutoSizeColumns(int c1, int c2, double extraSpace, bool allowShrink = false, bool includeHeaders = true)
        {
            var columns = Columns.Skip(c1).Take(c2 - c1 + 1).ToList();
            var before = columns.Select(column => column.ActualWidth).ToList();
            foreach (var column in columns)
            {
                column.Width = includeHeaders ? DataGridLength.Auto : DataGridLength.SizeToCells;
            }
            if (!_dg.IsLoaded)
            {
                return;
            }
            _dg.UpdateLayout();
            for (var i = 0; i < columns.Count; i++)
            {
                var width = columns[i].ActualWidth + extraSpace;
                columns[i].Width = new DataGridLength(allowShrink ? width : Math.Max(width, before[i]));
            }
        }

        /// <summary>The row headers are the DataGrid's one header column: NaN sizes it to its content.</summary>
        public void AutoSizeFixedColumns(int c1, int c2, double extraSpace)
        {
            if (RowHeaders.Columns.Count > 0)
            {
                _dg.RowHeaderWidth = double.NaN;
            }
        }

        /// <summary>WPF's DataGrid has no filter row; the client only ever turns filtering off.</summary>
        public void EnableFiltering(bool enable)
        {
        }

        /// <summary>
        /// Prints the column headers, shown rows and footers as a table the width of the page
        /// (PageWidth, the only scale mode), after the print dialog. maxPages is not enforced.
        /// </summary>
        public void Print(string documentName, ScaleMode scaleMode, Thickness margin, int maxPages)
        {
            var dialog = new PrintDialog();
            if (dialog.ShowDialog() != true)
            {
                return;
            }
            var columns = Columns.Where(column => column.Visible).OrderBy(column => column.DisplayIndex).ToList();
            var header = new Row { FontWeight = FontWeights.Bold };
            foreach (var column in columns)
            {
                header[column] = column.Header;
            }
            var group = new TableRowGroup();
            var lines = new[] { header }.Concat(Rows.Where(r => r.Visible)).Select(r => (Row: r, Keys: Columns))
                .Concat(ColumnFooters.Rows.Select(r => (Row: r, Keys: ColumnFooters.Columns)));
            foreach (var (row, keys) in lines)
            {
                var line = new TableRow();
                var weight = row.CellStyle.FontWeight ?? row.FontWeight;
                if (weight.HasValue)
                {
                    line.FontWeight = weight.Value;
                }
                if (row is GroupRow groupRow)
                {
                    line.Cells.Add(new TableCell(new Paragraph(new Run(Convert.ToString(GroupHeader(groupRow), CultureInfo.CurrentCulture)))) { ColumnSpan = Math.Max(1, columns.Count) });
                }
                else
                {
                    foreach (var column in columns)
                    {
                        line.Cells.Add(new TableCell(new BlockUIContainer(StripCell(row, column, keys))));
                    }
                }
                group.Rows.Add(line);
            }
            var table = new Table();
            foreach (var column in columns)
            {
                table.Columns.Add(new TableColumn());
            }
            table.RowGroups.Add(group);
            var document = new FlowDocument(table)
            {
                PagePadding = margin,
                PageWidth = dialog.PrintableAreaWidth,
                PageHeight = dialog.PrintableAreaHeight,
                ColumnWidth = dialog.PrintableAreaWidth,
            };
            dialog.PrintDocument(((IDocumentPaginatorSource)document).DocumentPaginator, documentName);
        }

        protected override int VisualChildrenCount => 1;

        protected override Visual GetVisualChild(int index)
        {
            return _layout;
        }

        protected override Size MeasureOverride(Size constraint)
        {
            _layout.Measure(constraint);
            return _layout.DesiredSize;
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            _layout.Arrange(new Rect(arrangeBounds));
            return arrangeBounds;
        }

        internal void RefreshView()
        {
            if (!_view.IsEditingItem && !_view.IsAddingNew)
            {
                _view.Refresh();
            }
        }

        internal Column FirstShownColumn()
        {
            return Columns.Where(column => column.Visible).OrderBy(column => column.DisplayIndex).FirstOrDefault();
        }

        internal object GroupHeader(GroupRow row)
        {
            return GroupHeaderConverter?.Convert(row.Group.Name, typeof(string), row, CultureInfo.CurrentCulture)
                ?? string.Format(CultureInfo.CurrentCulture, "{0} ({1} items)", row.Group.Name, row.Group.ItemCount);
        }

        /// <summary>Copies a row's height, background and font weight onto its DataGridRow, if shown.</summary>
        internal void ApplyRow(Row row)
        {
            if (!(_dg.ItemContainerGenerator.ContainerFromItem(row) is DataGridRow container))
            {
                return;
            }
            if (row.Background != null)
            {
                container.Background = row.Background;
            }
            else
            {
                // Leaves the DataGrid's row and alternating backgrounds.
                container.ClearValue(BackgroundProperty);
            }
            container.Height = row.Height;
            var weight = row.CellStyle.FontWeight ?? row.FontWeight;
            if (weight.HasValue)
            {
                container.FontWeight = weight.Value;
            }
            else
            {
                container.ClearValue(FontWeightProperty);
            }
        }

        internal void OnCellSet(GridPanel panel, Row row, Column column)
        {
            if (panel == _cells && column.GetCellContent(row) is Border bdr)
            {
                // The cell is already shown: make its content again.
                bdr.Child = null;
                CellFactory.CreateCellContent(this, bdr, new CellRange(Rows.IndexOf(row), Columns.IndexOf(column)));
            }
            else if (panel == ColumnFooters)
            {
                BuildStrips();
            }
        }

        void OnViewChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            LoadRows();
        }

        void GenerateColumns()
        {
            var properties = (CollectionView as IItemProperties)?.ItemProperties;
            Columns.Changed = null;
            foreach (var column in Columns.Where(c => c.AutoGenerated).ToList())
            {
                Columns.Remove(column);
            }
            foreach (var property in properties ?? Enumerable.Empty<ItemPropertyInfo>())
            {
                Columns.Add(new Column { Header = property.Name, Binding = new Binding(property.Name), DataType = property.PropertyType as Type, AutoGenerated = true });
            }
            Columns.Changed = OnColumnsChanged;
            OnColumnsChanged();
        }

        /// <summary>Rebuilds Rows from the collection view, keeping the selected item where it is still there.</summary>
        void LoadRows()
        {
            var keep = SelectedItem;
            _quiet = true;
            try
            {
                var rows = new List<Row>();
                if (CollectionView?.Groups != null && GroupRowPosition != GroupRowPosition.None)
                {
                    AddGroupRows(rows, CollectionView.Groups, 0, TryFindResource(typeof(GroupRow)) as Style);
                }
                else if (CollectionView != null)
                {
                    rows.AddRange(CollectionView.Cast<object>().Select(item => new Row { DataItem = item }));
                }
                Rows.Reset(rows);
                if (keep != null)
                {
                    SelectedItem = keep;
                }
            }
            finally
            {
                _quiet = false;
            }
            if (!Equals(SelectedItem, _lastItem))
            {
                OnSelectionChanged();
            }
            LoadedRows?.Invoke(this, EventArgs.Empty);
        }

        // Group rows take the GroupRow style from the grid's resources, as the XAML sets one there.
        static void AddGroupRows(List<Row> rows, IEnumerable items, int level, Style style)
        {
            foreach (var item in items)
            {
                if (item is CollectionViewGroup group)
                {
                    rows.Add(new GroupRow { Group = group, Level = level, Style = style });
                    AddGroupRows(rows, group.Items, level + 1, style);
                }
                else
                {
                    rows.Add(new Row { DataItem = item });
                }
            }
        }

        void OnSelectionChanged()
        {
            if (_quiet)
            {
                return;
            }
            SelectionChanged?.Invoke(this, new CellRangeEventArgs());
            var item = SelectedItem;
            if (!Equals(item, _lastItem))
            {
                _lastItem = item;
                SelectedItemChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// A header click sorts the collection view by the column's binding path, or, unbound, the
        /// rows by their values; the DataGrid's own sort would compare Row objects.
        /// </summary>
        void OnSorting(object sender, DataGridSortingEventArgs e)
        {
            e.Handled = true;
            var column = (Column)e.Column;
            var direction = column.SortDirection == ListSortDirection.Ascending ? ListSortDirection.Descending : ListSortDirection.Ascending;
            if (CollectionView != null)
            {
                var path = (column.Binding as Binding)?.Path?.Path;
                if (string.IsNullOrEmpty(path))
                {
                    return;
                }
                using (CollectionView.DeferRefresh())
                {
                    CollectionView.SortDescriptions.Clear();
                    CollectionView.SortDescriptions.Add(new SortDescription(path, direction));
                }
            }
            else
            {
                var sorted = Rows.OrderBy(row => row[column], Comparer<object>.Default).ToList();
                if (direction == ListSortDirection.Descending)
                {
                    sorted.Reverse();
                }
                Rows.Reset(sorted);
            }
            foreach (var c in Columns)
            {
                c.SortDirection = null;
            }
            column.SortDirection = direction;
        }

        void OnColumnsChanged()
        {
            _dg.Columns.Clear();
            foreach (var column in Columns)
            {
                column.Grid = this;
                _dg.Columns.Add(column);
            }
            BuildStrips();
        }

        void SyncHeaders()
        {
            var visibility = _headersVisibility;
            if (RowHeaders.Columns.Count == 0)
            {
                visibility &= ~DataGridHeadersVisibility.Row;
            }
            if (ColumnHeaders.Rows.Count == 0)
            {
                visibility &= ~DataGridHeadersVisibility.Column;
            }
            _dg.HeadersVisibility = visibility;
            _dg.ColumnHeaderHeight = ColumnHeaders.Rows.Count > 0 ? ColumnHeaders.Rows[0].Height : double.NaN;
        }

        void BuildStrips()
        {
            _top.Children.Clear();
            _bottom.Children.Clear();
            foreach (var row in TopRows)
            {
                _top.Children.Add(StripLine(row, Columns));
            }
            foreach (var row in BottomRows)
            {
                _bottom.Children.Add(StripLine(row, Columns));
            }
            foreach (var row in ColumnFooters.Rows)
            {
                _bottom.Children.Add(StripLine(row, ColumnFooters.Columns));
            }
        }

        /// <summary>One row outside the DataGrid: a cell per column, each as wide as its column.</summary>
        FrameworkElement StripLine(Row row, ColumnCollection keys)
        {
            var line = new StackPanel { Orientation = Orientation.Horizontal, Height = row.Height, Background = row.Background };
            var weight = row.CellStyle.FontWeight ?? row.FontWeight;
            if (weight.HasValue)
            {
                TextElement.SetFontWeight(line, weight.Value);
            }
            var rowHeader = new Border();
            rowHeader.SetBinding(WidthProperty, new Binding(nameof(DataGrid.RowHeaderActualWidth)) { Source = _dg });
            line.Children.Add(rowHeader);
            foreach (var column in Columns.OrderBy(c => c.DisplayIndex))
            {
                var cell = StripCell(row, column, keys);
                cell.Visibility = column.Visibility;
                cell.SetBinding(WidthProperty, new Binding(nameof(DataGridColumn.ActualWidth)) { Source = column });
                line.Children.Add(cell);
            }
            return line;
        }

        /// <summary>
        /// A cell of a row outside Rows. Footer values are keyed by the footers' own columns, which
        /// match the grid's by position.
        /// </summary>
        Cell StripCell(Row row, Column column, ColumnCollection keys)
        {
            var cell = column.CreateCell(row);
            if (keys != Columns)
            {
                var index = Columns.IndexOf(column);
                cell.Content = index < keys.Count ? row[keys[index]] : null;
            }
            return cell;
        }

        // A Canvas lets the strip be wider than the grid, so that shifting it by the DataGrid's
        // horizontal scroll shows the right part; it clips at the grid's edge.
        Canvas StripHost(StackPanel strip)
        {
            strip.RenderTransform = _shift;
            var host = new Canvas { ClipToBounds = true, Children = { strip } };
            host.SetBinding(HeightProperty, new Binding(nameof(ActualHeight)) { Source = strip });
            return host;
        }

        /// <summary>A copy of the selected items whose Clear also clears the grid's selection.</summary>
        sealed class SelectedItemList : List<object>, IList
        {
            readonly DataGrid _dg;

            internal SelectedItemList(DataGrid dg, IEnumerable<object> items)
                : base(items)
            {
                _dg = dg;
            }

            void IList.Clear()
            {
                Clear();
                _dg.SelectedCells.Clear();
            }
        }
    }
}
