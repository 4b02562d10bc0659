// Stand-in for ComponentOne's C1 FlexGrid for WPF, which can't be had here: cells, cell ranges, the cell factory and the grid's panels.
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace C1.WPF.FlexGrid
{
    /// <summary>
    /// Row and column indexes of a cell, into the grid's Rows and Columns.
    /// </summary>
    public class CellRange
    {
        public CellRange(int row, int column)
        {
            Row = row;
            Column = column;
        }

        public int Row { get; }

        public int Column { get; }
    }

    public class CellRangeEventArgs : EventArgs
    {
    }

    /// <summary>
    /// The element that shows one cell's value, so that XAML styles aimed at Cell apply.
    /// </summary>
    public class Cell : ContentControl
    {
        static Cell()
        {
            FocusableProperty.OverrideMetadata(typeof(Cell), new FrameworkPropertyMetadata(false));
        }
    }

    /// <summary>
    /// Fills the Border of each shown cell. Subclasses style the border or row and call the base,
    /// which puts in the value (or, in a group row's first column, the group header) and copies the
    /// row's height, background and font weight onto its DataGridRow.
    /// </summary>
    public class CellFactory
    {
        public virtual void CreateCellContent(C1FlexGrid grid, Border bdr, CellRange rng)
        {
            var row = grid.Rows[rng.Row];
            var column = grid.Columns[rng.Column];
            if (row is GroupRow groupRow)
            {
                // A Canvas does not clip, so the header runs on across the row's other cells.
                if (column == grid.FirstShownColumn())
                {
                    bdr.Child = new Canvas { Children = { new Cell { Content = grid.GroupHeader(groupRow) } } };
                }
            }
            else
            {
                bdr.Child = column.CreateCell(row);
            }
            grid.ApplyRow(row);
        }
    }

    /// <summary>
    /// One part of the grid: the cells, the row headers, the column headers or the column footers.
    /// The column headers share the grid's Columns and the row headers its Rows. The column footers
    /// keep their own Columns, matched to the grid's by position: the client adds one footer column
    /// per grid column after making the grid's through ColumnHeaders.
    /// </summary>
    public class GridPanel
    {
        readonly C1FlexGrid _grid;

        internal GridPanel(C1FlexGrid grid, RowCollection rows, ColumnCollection columns)
        {
            _grid = grid;
            Rows = rows;
            Columns = columns;
        }

        public RowCollection Rows { get; }

        public ColumnCollection Columns { get; }

        /// <summary>
        /// Sets a cell's value. A column-header cell sets the column's Header: WPF's DataGrid has
        /// one header row.
        /// </summary>
        public object this[int row, int column]
        {
            set
            {
                if (this == _grid.ColumnHeaders)
                {
                    Columns[column].Header = value;
                    return;
                }
                Rows[row][Columns[column]] = value;
                _grid.OnCellSet(this, Rows[row], Columns[column]);
            }
        }
    }
}
