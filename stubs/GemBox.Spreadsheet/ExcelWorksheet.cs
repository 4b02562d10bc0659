// Stand-in for GemBox.Spreadsheet, which can't be had here: worksheets, cells, columns and styles, each over its ClosedXML counterpart.
using System.Collections.Generic;
using ClosedXML.Excel;

namespace GemBox.Spreadsheet
{
    public sealed class ExcelWorksheet
    {
        internal ExcelWorksheet(IXLWorksheet sheet)
        {
            Sheet = sheet;
            Cells = new ExcelCellCollection(sheet);
            Columns = new ExcelColumnCollection(sheet);
        }

        internal IXLWorksheet Sheet { get; }

        public ExcelCellCollection Cells { get; }

        public ExcelColumnCollection Columns { get; }
    }

    /// <summary>
    /// Cells by zero-based row and column, as GemBox counts them.
    /// </summary>
    public sealed class ExcelCellCollection
    {
        readonly IXLWorksheet sheet;

        // One object per cell, so a hyperlink set over several statements stays together.
        readonly Dictionary<(int, int), ExcelCell> cells = new Dictionary<(int, int), ExcelCell>();

        internal ExcelCellCollection(IXLWorksheet sheet)
        {
            this.sheet = sheet;
        }

        public ExcelCell this[int row, int column]
        {
            get
            {
                if (!cells.TryGetValue((row, column), out var cell))
                    cells[(row, column)] = cell = new ExcelCell(sheet.Cell(row + 1, column + 1));
                return cell;
            }
        }

        public CellRange GetSubrangeAbsolute(int firstRow, int firstColumn, int lastRow, int lastColumn)
        {
            return new CellRange(sheet.Range(firstRow + 1, firstColumn + 1, lastRow + 1, lastColumn + 1));
        }
    }

    public sealed class CellRange
    {
        readonly IXLRange range;

        internal CellRange(IXLRange range)
        {
            this.range = range;
        }

        public bool Merged
        {
            get { return range.IsMerged(); }
            set { if (value) range.Merge(); else range.Unmerge(); }
        }
    }

    public sealed class ExcelCell
    {
        readonly IXLCell cell;
        ExcelHyperlink hyperlink;

        internal ExcelCell(IXLCell cell)
        {
            this.cell = cell;
            Style = new CellStyle(cell.Style);
        }

        /// <summary>
        /// Text, numbers, dates and booleans keep their kind; other values are written as text.
        /// </summary>
        public object Value
        {
            set { cell.Value = XLCellValue.FromObject(value); }
        }

        public string Formula
        {
            get { return cell.FormulaA1; }
            set { cell.FormulaA1 = value; }
        }

        public CellStyle Style { get; }

        public ExcelHyperlink Hyperlink => hyperlink ?? (hyperlink = new ExcelHyperlink(cell));
    }

    public sealed class ExcelHyperlink
    {
        readonly IXLCell cell;
        string location;

        internal ExcelHyperlink(IXLCell cell)
        {
            this.cell = cell;
        }

        /// <summary>
        /// True for a URL or mail address, False for a place in the workbook.
        /// </summary>
        public bool IsExternal { get; set; }

        public string Location
        {
            get { return location; }
            set
            {
                location = value;
                if (string.IsNullOrEmpty(value))
                    return; // an empty link is no link: the cell keeps its text alone
                var link = cell.GetHyperlink();
                if (IsExternal)
                    link.ExternalAddress = new System.Uri(value);
                else
                    link.InternalAddress = value;
            }
        }
    }

    /// <summary>
    /// Columns by zero-based index.
    /// </summary>
    public sealed class ExcelColumnCollection
    {
        readonly IXLWorksheet sheet;

        internal ExcelColumnCollection(IXLWorksheet sheet)
        {
            this.sheet = sheet;
        }

        public ExcelColumn this[int index] => new ExcelColumn(sheet.Column(index + 1));
    }

    public sealed class ExcelColumn
    {
        readonly IXLColumn column;

        internal ExcelColumn(IXLColumn column)
        {
            this.column = column;
            Style = new CellStyle(column.Style);
        }

        /// <summary>
        /// In 1/256 of a character, as GemBox measures it.
        /// </summary>
        public int Width
        {
            get { return (int)(column.Width * 256); }
            set { column.Width = value / 256.0; }
        }

        public bool Hidden
        {
            get { return column.IsHidden; }
            set { if (value) column.Hide(); else column.Unhide(); }
        }

        public CellStyle Style { get; }
    }
}
