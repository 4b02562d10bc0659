// Stand-in for GemBox's XPS conversion, which can't be had here: WPF lays a flow document out on pages and writes them to an XPS package in memory. GemBox.Document links this file too.
using System;
using System.IO;
using System.IO.Packaging;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Xps.Packaging;

namespace GemBox
{
    static class XpsConverter
    {
        /// <summary>
        /// A4 pages at 96 units an inch, one column wide.
        /// </summary>
        internal static XpsDocument ToXps(FlowDocument document, bool landscape)
        {
            document.PageWidth = landscape ? 1122.5 : 793.7;
            document.PageHeight = landscape ? 793.7 : 1122.5;
            document.PagePadding = new Thickness(48);
            document.ColumnWidth = double.PositiveInfinity;
            var package = Package.Open(new MemoryStream(), FileMode.Create, FileAccess.ReadWrite);
            // The viewer reads the pages back through the package's URI, so the package is registered under it.
            var uri = new Uri("pack://" + Guid.NewGuid().ToString("N") + ".xps");
            PackageStore.AddPackage(uri, package);
            var xps = new XpsDocument(package, CompressionOption.NotCompressed, uri.AbsoluteUri);
            XpsDocument.CreateXpsDocumentWriter(xps).Write(((IDocumentPaginatorSource)document).DocumentPaginator);
            return xps;
        }
    }
}
