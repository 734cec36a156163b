// Stand-in for Aspose.Pdf.Document, with only the members the parts call: open a PDF from a stream (PDFsharp),
// its title, its form (AcroForm through PDFsharp, XFA as a plain stand-in), save, dispose. XPS input is not
// readable by any served package: loading with XpsLoadOptions throws.
using System;
using System.IO;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace Aspose.Pdf
{
    public partial class Document : IDisposable
    {
        private readonly Stream source;

        internal PdfDocument Pdf { get; private set; }

        public Document(Stream input)
        {
            FallbackFonts.Ensure();
            source = input;
            Pdf = PdfReader.Open(input, PdfDocumentOpenMode.Modify);
            Info = new DocumentInfo(Pdf);
            Form = new Forms.Form(Pdf);
        }

        public Document(Stream input, LoadOptions options)
        {
            throw new NotSupportedException("Loading " + options.GetType().Name.Replace("LoadOptions", "") + " input is not available in this stand-in.");
        }

        public DocumentInfo Info { get; }

        public Forms.Form Form { get; }

        /// <summary>Saves over the stream the document was loaded from.</summary>
        public void Save()
        {
            var ms = new MemoryStream();
            Pdf.Save(ms, false);
            source.Position = 0;
            source.SetLength(0);
            ms.WriteTo(source);
            source.Flush();
        }

        public void Save(string outputFileName)
        {
            Pdf.Save(outputFileName);
        }

        public void Dispose()
        {
            Pdf?.Dispose();
        }
    }

    public partial class DocumentInfo
    {
        private readonly PdfDocument pdf;

        internal DocumentInfo(PdfDocument pdf)
        {
            this.pdf = pdf;
        }

        public string Title
        {
            get { return pdf.Info.Title; }
            set { pdf.Info.Title = value; }
        }
    }

    public abstract partial class LoadOptions
    {
    }

    public partial class XpsLoadOptions : LoadOptions
    {
    }
}
