// Stand-in for GemBox.Spreadsheet, which can't be had here: the workbook, saved through ClosedXML and read through ExcelDataReader.
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Xps.Packaging;
using ClosedXML.Excel;
using ExcelDataReader;
using ExcelDataReader.Exceptions;

namespace GemBox.Spreadsheet
{
    public static class SpreadsheetInfo
    {
        /// <summary>
        /// The key the caller gave; nothing checks it.
        /// </summary>
        public static string License { get; private set; }

        public static void SetLicense(string serialKey)
        {
            License = serialKey;
        }
    }

    public sealed class ExcelFile
    {
        readonly XLWorkbook workbook;

        public ExcelFile() : this(new XLWorkbook()) { }

        ExcelFile(XLWorkbook workbook)
        {
            this.workbook = workbook;
            Worksheets = new ExcelWorksheetCollection(workbook);
        }

        public ExcelWorksheetCollection Worksheets { get; }

        /// <summary>
        /// Saves as .xlsx, the only format the callers write.
        /// </summary>
        public void Save(string fileName)
        {
            workbook.SaveAs(fileName);
        }

        /// <summary>
        /// Reads a .xlsx, .xls or CSV file, by the kind of options given, into a new workbook.
        /// </summary>
        public static ExcelFile Load(Stream stream, LoadOptions options)
        {
            // The caller rewinds the same stream to try again with a password, so it stays open.
            var config = new ExcelReaderConfiguration { Password = (options as XlsxLoadOptions)?.Password, LeaveOpen = true };
            var file = new ExcelFile();
            try
            {
                using (var reader = options is CsvLoadOptions ? ExcelReaderFactory.CreateCsvReader(stream, config)
                    : options is XlsLoadOptions ? ExcelReaderFactory.CreateBinaryReader(stream, config)
                    : ExcelReaderFactory.CreateOpenXmlReader(stream, config))
                {
                    do
                    {
                        var sheet = file.Worksheets.Add(string.IsNullOrEmpty(reader.Name) ? "Sheet" + (file.workbook.Worksheets.Count + 1) : reader.Name).Sheet;
                        for (int row = 1; reader.Read(); row++)
                            for (int column = 0; column < reader.FieldCount; column++)
                                sheet.Cell(row, column + 1).Value = XLCellValue.FromObject(reader.GetValue(column));
                    } while (reader.NextResult());
                }
            }
            catch (InvalidPasswordException)
            {
                // The file viewer asks for a password when it sees this message.
                throw new FileFormatException("File contains corrupted data.");
            }
            return file;
        }

        /// <summary>
        /// Lays each worksheet out as a table on landscape A4 pages.
        /// </summary>
        public XpsDocument ConvertToXpsDocument(SaveOptions options)
        {
            var document = new FlowDocument();
            foreach (var sheet in workbook.Worksheets)
            {
                document.Blocks.Add(new Paragraph(new Bold(new Run(sheet.Name))));
                var used = sheet.RangeUsed();
                if (used == null)
                    continue;
                var table = new Table { CellSpacing = 0, BorderBrush = System.Windows.Media.Brushes.LightGray, BorderThickness = new Thickness(0.5) };
                var group = new TableRowGroup();
                table.RowGroups.Add(group);
                foreach (var row in used.Rows())
                {
                    var tableRow = new TableRow();
                    foreach (var cell in row.Cells())
                    {
                        Inline text = new Run(cell.GetFormattedString());
                        if (cell.Style.Font.Bold)
                            text = new Bold(text);
                        tableRow.Cells.Add(new TableCell(new Paragraph(text)) { BorderBrush = table.BorderBrush, BorderThickness = table.BorderThickness, Padding = new Thickness(2) });
                    }
                    group.Rows.Add(tableRow);
                }
                document.Blocks.Add(table);
            }
            return GemBox.XpsConverter.ToXps(document, true);
        }
    }

    public sealed class ExcelWorksheetCollection
    {
        readonly XLWorkbook workbook;

        internal ExcelWorksheetCollection(XLWorkbook workbook)
        {
            this.workbook = workbook;
        }

        /// <summary>
        /// Excel takes at most 31 characters and none of : \ / ? * [ ] in a sheet name, so others are cut or replaced.
        /// </summary>
        public ExcelWorksheet Add(string name)
        {
            name = new string(name.Select(c => ":\\/?*[]".IndexOf(c) >= 0 ? '_' : c).ToArray());
            return new ExcelWorksheet(workbook.Worksheets.Add(name.Length > 31 ? name.Substring(0, 31) : name));
        }
    }

    public abstract class LoadOptions
    {
        public static LoadOptions CsvDefault => new CsvLoadOptions();
    }

    sealed class CsvLoadOptions : LoadOptions { }

    public sealed class XlsxLoadOptions : LoadOptions
    {
        public string Password { get; set; }
    }

    public sealed class XlsLoadOptions : LoadOptions { }

    /// <summary>
    /// Only XPS is written through options.
    /// </summary>
    public sealed class SaveOptions
    {
        public static SaveOptions XpsDefault { get; } = new SaveOptions();
    }
}
