// Stand-in for GemBox.Spreadsheet, which can't be had here: cell and column styles over ClosedXML's.
using ClosedXML.Excel;

namespace GemBox.Spreadsheet
{
    public sealed class CellStyle
    {
        readonly IXLStyle style;

        internal CellStyle(IXLStyle style)
        {
            this.style = style;
            Font = new ExcelFont(style.Font);
        }

        public ExcelFont Font { get; }

        public HorizontalAlignmentStyle HorizontalAlignment
        {
            get { return (HorizontalAlignmentStyle)style.Alignment.Horizontal; }
            set { style.Alignment.Horizontal = (XLAlignmentHorizontalValues)value; }
        }

        public bool WrapText
        {
            get { return style.Alignment.WrapText; }
            set { style.Alignment.WrapText = value; }
        }
    }

    public sealed class ExcelFont
    {
        public const int BoldWeight = 700;

        readonly IXLFont font;

        internal ExcelFont(IXLFont font)
        {
            this.font = font;
        }

        /// <summary>
        /// 400 is normal; ClosedXML keeps only bold (700 and over) or not.
        /// </summary>
        public int Weight
        {
            get { return font.Bold ? BoldWeight : 400; }
            set { font.Bold = value >= BoldWeight; }
        }

        public UnderlineStyle UnderlineStyle
        {
            get { return (UnderlineStyle)font.Underline; }
            set { font.Underline = (XLFontUnderlineValues)value; }
        }

        /// <summary>
        /// Write-only here, whereas GemBox's ExcelFont.Color can be read back as well.
        /// </summary>
        public SpreadsheetColor Color
        {
            set { font.FontColor = XLColor.FromName(value.Name); }
        }
    }

    /// <summary>
    /// A colour by its name, which ClosedXML knows too.
    /// </summary>
    public struct SpreadsheetColor
    {
        internal SpreadsheetColor(string name)
        {
            Name = name;
        }

        internal string Name { get; }

        public static SpreadsheetColor FromName(ColorName name)
        {
            return new SpreadsheetColor(name.ToString());
        }
    }

    /// <summary>
    /// Only Blue is defined in this stub, whereas GemBox's ColorName lists many colours.
    /// </summary>
    public enum ColorName
    {
        Blue
    }

    // The values are ClosedXML's, so each casts straight across.
    public enum UnderlineStyle
    {
        None = XLFontUnderlineValues.None,
        Single = XLFontUnderlineValues.Single
    }

    public enum HorizontalAlignmentStyle
    {
        General = XLAlignmentHorizontalValues.General,
        Left = XLAlignmentHorizontalValues.Left,
        Center = XLAlignmentHorizontalValues.Center,
        Right = XLAlignmentHorizontalValues.Right
    }
}
