// Stand-in for GemBox.Document, which can't be had here: HTML saved as PDF through HtmlRenderer.PdfSharp, DOCX read through the Open XML SDK and RTF through WPF, both shown as XPS through WPF.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Xps.Packaging;
using DocumentFormat.OpenXml.Packaging;
using TheArtOfDev.HtmlRenderer.PdfSharp;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace GemBox.Document
{
    public static class ComponentInfo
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

    /// <summary>
    /// A document loaded from HTML, which can be saved as PDF, or from DOCX or RTF, which can be turned into XPS.
    /// </summary>
    public sealed class DocumentModel
    {
        string html;
        FlowDocument flow;

        public IList<Section> Sections { get; } = new List<Section> { new Section() };

        public static DocumentModel Load(Stream stream, LoadOptions options)
        {
            var model = new DocumentModel();
            if (options is HtmlLoadOptions)
            {
                using (var reader = new StreamReader(stream, Encoding.UTF8, true, 4096, true))
                    model.html = reader.ReadToEnd();
                return model;
            }
            if (options is RtfLoadOptions)
            {
                model.flow = new FlowDocument();
                new TextRange(model.flow.ContentStart, model.flow.ContentEnd).Load(stream, DataFormats.Rtf);
                return model;
            }
            // The Open XML SDK can't decrypt, so a password only ends the caller's retries.
            if (!string.IsNullOrEmpty(((DocxLoadOptions)options).Password))
                throw new NotSupportedException("Password-protected documents can't be opened here.");
            using (var docx = WordprocessingDocument.Open(stream, false))
            {
                model.flow = new FlowDocument();
                foreach (var element in docx.MainDocumentPart.Document.Body.Elements())
                {
                    if (element is W.Paragraph paragraph)
                        model.flow.Blocks.Add(ToParagraph(paragraph));
                    else if (element is W.Table table)
                        model.flow.Blocks.Add(ToTable(table));
                }
            }
            return model;
        }

        /// <summary>
        /// Writes the HTML as PDF with the first section's paper size and margins.
        /// </summary>
        public void Save(string path)
        {
            if (html == null || !path.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("Only a document loaded from HTML is saved, and only as PDF.");
            var setup = Sections[0].PageSetup;
            var config = new PdfGenerateConfig
            {
                PageSize = (PdfSharp.PageSize)setup.PaperType,
                MarginLeft = (int)Math.Round(setup.PageMargins.Left),
                MarginRight = (int)Math.Round(setup.PageMargins.Right),
                MarginTop = (int)Math.Round(setup.PageMargins.Top),
                MarginBottom = (int)Math.Round(setup.PageMargins.Bottom)
            };
            PdfGenerator.GeneratePdf(html, config).Save(path);
        }

        public XpsDocument ConvertToXpsDocument(SaveOptions options)
        {
            if (flow == null)
                throw new NotSupportedException("Only a document loaded from DOCX or RTF is turned into XPS.");
            return XpsConverter.ToXps(flow, false);
        }

        /// <summary>
        /// The text of the paragraph's runs, keeping bold and italic.
        /// </summary>
        static Paragraph ToParagraph(W.Paragraph source)
        {
            var paragraph = new Paragraph();
            foreach (var run in source.Descendants<W.Run>())
            {
                Inline inline = new Run(run.InnerText);
                var properties = run.RunProperties;
                if (properties?.Bold != null && (properties.Bold.Val == null || properties.Bold.Val.Value))
                    inline = new Bold(inline);
                if (properties?.Italic != null && (properties.Italic.Val == null || properties.Italic.Val.Value))
                    inline = new Italic(inline);
                paragraph.Inlines.Add(inline);
            }
            return paragraph;
        }

        static Table ToTable(W.Table source)
        {
            var table = new Table { CellSpacing = 0 };
            var group = new TableRowGroup();
            table.RowGroups.Add(group);
            foreach (var sourceRow in source.Elements<W.TableRow>())
            {
                var row = new TableRow();
                foreach (var sourceCell in sourceRow.Elements<W.TableCell>())
                {
                    var cell = new TableCell { BorderBrush = Brushes.Gray, BorderThickness = new Thickness(0.5), Padding = new Thickness(2) };
                    foreach (var paragraph in sourceCell.Elements<W.Paragraph>())
                        cell.Blocks.Add(ToParagraph(paragraph));
                    row.Cells.Add(cell);
                }
                group.Rows.Add(row);
            }
            return table;
        }
    }

    public sealed class Section
    {
        public PageSetup PageSetup { get; } = new PageSetup();
    }

    public sealed class PageSetup
    {
        public PaperType PaperType { get; set; } = PaperType.A4;

        public PageMargins PageMargins { get; } = new PageMargins();
    }

    /// <summary>
    /// In points; an inch each by default.
    /// </summary>
    public sealed class PageMargins
    {
        public double Left { get; set; } = 72;
        public double Right { get; set; } = 72;
        public double Top { get; set; } = 72;
        public double Bottom { get; set; } = 72;
    }

    // The values are PDFsharp's, so each casts straight across.
    public enum PaperType
    {
        A4 = PdfSharp.PageSize.A4,
        A5 = PdfSharp.PageSize.A5,
        Letter = PdfSharp.PageSize.Letter
    }

    public abstract class LoadOptions
    {
        public static LoadOptions RtfDefault => new RtfLoadOptions();
    }

    sealed class RtfLoadOptions : LoadOptions { }

    public sealed class HtmlLoadOptions : LoadOptions
    {
        /// <summary>
        /// Kept; the HTML is handed on whole either way.
        /// </summary>
        public bool PreserveUnsupportedFeatures { get; set; }
    }

    public sealed class DocxLoadOptions : LoadOptions
    {
        public string Password { get; set; }
    }

    /// <summary>
    /// Only XPS is written through options.
    /// </summary>
    public sealed class SaveOptions
    {
        public static SaveOptions XpsDefault { get; } = new SaveOptions();
    }
}
