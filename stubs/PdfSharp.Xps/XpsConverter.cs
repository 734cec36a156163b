// Stand-in for PdfSharp.Xps (XpsDocument.Open, XpsConverter.Convert), with only the members the parts call. No
// served package renders XPS: this plain stand-in reads the package's fixed pages and writes a PDF with one blank
// page of the same size for each, so the calling code runs.
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;
using PdfSharp.Pdf;

namespace PdfSharp.Xps.XpsModel
{
    public partial class XpsDocument
    {
        /// <summary>Page sizes in XPS units (1/96 inch).</summary>
        internal List<(double Width, double Height)> Pages { get; } = new List<(double, double)>();

        public static XpsDocument Open(Stream stream)
        {
            var document = new XpsDocument();
            stream.Position = 0;
            using (var zip = new ZipArchive(stream, ZipArchiveMode.Read, true))
            {
                foreach (var entry in zip.Entries.Where(e => e.FullName.EndsWith(".fpage")).OrderBy(e => e.FullName))
                {
                    using (var page = entry.Open())
                    {
                        var root = XElement.Load(page);
                        document.Pages.Add(((double?)root.Attribute("Width") ?? 816, (double?)root.Attribute("Height") ?? 1056));
                    }
                }
            }

            return document;
        }
    }
}

namespace PdfSharp.Xps
{
    public static partial class XpsConverter
    {
        public static void Convert(XpsModel.XpsDocument xpsDocument, string pdfFilename, int docIndex)
        {
            using (var pdf = new PdfDocument())
            {
                foreach (var size in xpsDocument.Pages)
                {
                    var page = pdf.AddPage();
                    page.Width = PdfSharp.Drawing.XUnit.FromPoint(size.Width * 72 / 96);
                    page.Height = PdfSharp.Drawing.XUnit.FromPoint(size.Height * 72 / 96);
                }

                pdf.Save(pdfFilename);
            }
        }
    }
}
