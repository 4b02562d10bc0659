// Stand-in for ComponentOne's C1 FlexGrid for WPF, which can't be had here: rows, group rows and their collection.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace C1.WPF.FlexGrid
{
    /// <summary>
    /// A grid row. It is a FrameworkContentElement with Height and Background as dependency
    /// properties, because the client's XAML styles GroupRow with setters for them. Shown rows are
    /// the items of the grid's inner DataGrid; the grid copies Height, Background and FontWeight
    /// onto the DataGridRow when its cells are made.
    /// </summary>
    public class Row : FrameworkContentElement
    {
        public static readonly DependencyProperty HeightProperty = DependencyProperty.Register(
            nameof(Height), typeof(double), typeof(Row), new PropertyMetadata(double.NaN, (d, e) => ((Row)d).Collection?.Changed?.Invoke()));

        public static readonly DependencyProperty BackgroundProperty = DependencyProperty.Register(
            nameof(Background), typeof(Brush), typeof(Row));

        // Values of unbound cells, by column.
        readonly Dictionary<Column, object> _values = new Dictionary<Column, object>();
        bool _visible = true;

        internal RowCollection Collection;

        /// <summary>NaN, the default, leaves the height to the content.</summary>
        public double Height
        {
            get { return (double)GetValue(HeightProperty); }
            set { SetValue(HeightProperty, value); }
        }

        public Brush Background
        {
            get { return (Brush)GetValue(BackgroundProperty); }
            set { SetValue(BackgroundProperty, value); }
        }

        /// <summary>Null leaves the weight to the grid.</summary>
        public FontWeight? FontWeight { get; set; }

        public CellStyle CellStyle { get; } = new CellStyle();

        /// <summary>The bound item; null for an unbound row or a group row.</summary>
        public object DataItem { get; internal set; }

        public C1FlexGrid Grid => Collection?.Grid;

        /// <summary>False for the blank rows the XAML adds above and below the data.</summary>
        public bool IsStandard { get; set; } = true;

        public bool Visible
        {
            get { return _visible; }
            set
            {
                _visible = value;
                Grid?.RefreshView();
            }
        }

        internal object this[Column column]
        {
            get { return _values.TryGetValue(column, out var value) ? value : null; }
            set { _values[column] = value; }
        }
    }

    /// <summary>
    /// The header row of one group of the grid's collection view.
    /// </summary>
    public class GroupRow : Row
    {
        public CollectionViewGroup Group { get; internal set; }

        /// <summary>Nesting depth, 0 for the outermost group; it indexes the view's GroupDescriptions.</summary>
        public int Level { get; internal set; }
    }

    /// <summary>
    /// The cell style of a row; only the font weight is used.
    /// </summary>
    public class CellStyle
    {
        public FontWeight? FontWeight { get; set; }
    }

    /// <summary>
    /// The rows of a grid or of one of its panels. Changed tells the grid to redraw what it builds
    /// from these rows (headers, footers); a row's Height change calls it too.
    /// </summary>
    public class RowCollection : ObservableCollection<Row>
    {
        internal readonly C1FlexGrid Grid;
        internal Action Changed;

        internal RowCollection(C1FlexGrid grid)
        {
            Grid = grid;
        }

        protected override void InsertItem(int index, Row item)
        {
            item.Collection = this;
            base.InsertItem(index, item);
        }

        protected override void SetItem(int index, Row item)
        {
            item.Collection = this;
            base.SetItem(index, item);
        }

        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnCollectionChanged(e);
            Changed?.Invoke();
        }

        /// <summary>Puts in all rows at once, with one Reset notice instead of one per row.</summary>
        internal void Reset(IEnumerable<Row> rows)
        {
            Items.Clear();
            foreach (var row in rows)
            {
                row.Collection = this;
                Items.Add(row);
            }
            OnPropertyChanged(new PropertyChangedEventArgs("Count"));
            OnPropertyChanged(new PropertyChangedEventArgs("Item[]"));
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }
    }
}
