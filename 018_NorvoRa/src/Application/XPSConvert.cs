/*
 * Loads an XPS stream and saves it as PDF. Aspose is tried first, and PdfSharp's XPS reader is the
 * fallback. The constructor records which library succeeded in DocumentType, and SaveDocument
 * dispatches on that value. If both loaders fail, the constructor throws, and FileHandler.NewFile
 * catches the exception.
 */
using System;
using System.IO;
using System.Text;
using Aspose.Pdf;
using PdfSharp.Xps;
using PdfSharp.Xps.XpsModel;

namespace NorvoRa.Application
{
    class XPSConvert : IDisposable
    {
        #region Private Variables

        private enum DocumentTypes { None, Aspose, PDFSharp };

        /// <summary>
        /// Set once in the constructor, and it decides which document property SaveDocument reads.
        /// </summary>
        private DocumentTypes DocumentType;

        private XpsDocument pdfSharpDocument { get; set; }

        private Document asposeDocument { get; set; }

        #endregion

        public XPSConvert(FileStream XpsStream)
        {
            DocumentType = DocumentTypes.None;

            try
            {
                asposeDocument = new Document(XpsStream, new XpsLoadOptions());
                DocumentType = DocumentTypes.Aspose;
            }
            catch
            {
                Log.LogEvent("Could not load file with Aspose, trying PDF sharp");

                // Aspose may have consumed part of the stream before failing, so it is rewound to
                // let PdfSharp read from the start.
                XpsStream.Seek(0, SeekOrigin.Begin);
                // An exception here leaves the constructor, so no half-built instance reaches
                // SaveDocument.
                pdfSharpDocument = XpsDocument.Open(XpsStream);
                DocumentType = DocumentTypes.PDFSharp;
            }
        }

        public void SaveDocument(string targetPath)
        {
            switch (DocumentType)
            {
                case DocumentTypes.Aspose:
                    SaveAspose(targetPath);
                    break;
                case DocumentTypes.PDFSharp:
                    SavePDFSharp(targetPath);
                    break;
                case DocumentTypes.None:
                    throw new InvalidDataException("Document not loaded");
            }
        }

        private void SaveAspose(string target)
        {
            asposeDocument.Save(target);
        }

        private void SavePDFSharp(string target)
        {
            XpsConverter.Convert(pdfSharpDocument, target, 0);
        }

        public void Dispose()
        {
            if (asposeDocument != null)
            {
                asposeDocument.Dispose();
            }
        }
    }
}
