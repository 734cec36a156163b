using System;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Xunit;

namespace MergeFieldRemover.Tests
{
    public class ProgramTests : IDisposable
    {
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mfr-" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(dir, true);

        [Fact]
        public void RemoveFields_LeavesListedFieldsAsTextUnwrapsControlsDropsLeapXml()
        {
            // What Main does once the licence check is behind it: the file is rewritten in place.
            var path = DocxFiles.Make(Path.Combine(dir, "letter.docx"));

            Program.RemoveFields(path, path);

            Assert.Equal("Dear Jane Citizen,\n14/12/2026 page 1\nMatter 1001\nRef: M-1001\nSee  above", DocxFiles.BodyText(path));
            using (var doc = WordprocessingDocument.Open(path, false))
            {
                var body = doc.MainDocumentPart.Document.Body;
                Assert.Empty(body.Descendants<FieldChar>());
                Assert.Empty(body.Descendants<SdtElement>());
                // PAGE is not among the field types turned into text.
                Assert.Equal(" PAGE ", body.Descendants<SimpleField>().Single().Instruction.Value);
                var kept = doc.MainDocumentPart.CustomXmlParts.Single();
                Assert.Equal("urn:other-vendor", kept.CustomXmlPropertiesPart.DataStoreItem.Descendants<DocumentFormat.OpenXml.CustomXmlDataProperties.SchemaReference>().Single().Uri.Value);
            }
        }

        [Fact]
        public void Main_LicenceCheckRefuses_FileLeftAsItWas()
        {
            var path = DocxFiles.Make(Path.Combine(dir, "letter.docx"));
            var before = File.ReadAllBytes(path);

            Program.Main(new[] { path });

            Assert.Equal(before, File.ReadAllBytes(path));
        }
    }
}
