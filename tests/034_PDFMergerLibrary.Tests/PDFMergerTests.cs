using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using PDFMergerLibrary;
using TestFiles;
using Xunit;

namespace PDFMergerLibrary.Tests
{
    public class PDFMergerTests : IDisposable
    {
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pdfmerger-" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(dir, true);

        [Fact]
        public void MergePDF_FillsNestedAndFlatFieldsInPlace()
        {
            // As 012 calls it: source and destination are the same file.
            var pdf = FormFiles.MakeForm(Path.Combine(dir, "form.pdf"));
            var xml = FormFiles.MakeData(Path.Combine(dir, "data.xml"));

            PDFMerger.MergePDF(pdf, xml, pdf);

            Assert.Equal("Jane Citizen", FormFiles.Value(pdf, "Client.Name"));
            Assert.Equal("M-1001", FormFiles.Value(pdf, "MatterRef"));
            // The temp copy taken for the in-place merge is gone again.
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "form.pdf")));
        }

        [Fact]
        public void MergePDF_ToAnotherFile_LeavesSourceUnfilled()
        {
            var pdf = FormFiles.MakeForm(Path.Combine(dir, "form.pdf"));
            var xml = FormFiles.MakeData(Path.Combine(dir, "data.xml"));
            var target = Path.Combine(dir, "filled.pdf");

            PDFMerger.MergePDF(pdf, xml, target);

            Assert.Equal("M-1001", FormFiles.Value(target, "MatterRef"));
            Assert.Null(FormFiles.Value(pdf, "MatterRef"));
        }

        [Fact]
        public void ExportPDFToXML_WritesEachFieldWithItsValue()
        {
            var pdf = FormFiles.MakeForm(Path.Combine(dir, "form.pdf"));
            PDFMerger.MergePDF(pdf, FormFiles.MakeData(Path.Combine(dir, "data.xml")), pdf);
            var xml = Path.Combine(dir, "export.xml");

            PDFMerger.ExportPDFToXML(pdf, xml);

            var fields = XDocument.Load(xml).Root.Elements("field").ToDictionary(f => (string)f.Attribute("name"), f => (string)f.Element("value"));
            Assert.Equal("Jane Citizen", fields["Client.Name"]);
            Assert.Equal("M-1001", fields["MatterRef"]);
        }

        [Fact]
        public void InitAspose_LicenceCheckRefuses()
        {
            Assert.Throws<FileNotFoundException>(() => PDFMerger.InitAspose());
        }
    }
}
