// Test helper: makes a real .docx with OpenXml: a MERGEFIELD (complex field), a DATE (simple field), a PAGE
// field, block and inline content controls, the text "Error! Bookmark not defined." split over two runs, and two
// custom XML parts, one whose schema names LEAP and one whose schema does not.
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.CustomXmlDataProperties;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

namespace MergeFieldRemover.Tests
{
    public static class DocxFiles
    {
        public static string Make(string path)
        {
            using (var doc = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
            {
                var main = doc.AddMainDocumentPart();
                main.Document = new Document(new Body(
                    new Paragraph(Text("Dear "),
                        new Run(new FieldChar { FieldCharType = FieldCharValues.Begin }),
                        new Run(new FieldCode(" MERGEFIELD ClientName ") { Space = SpaceProcessingModeValues.Preserve }),
                        new Run(new FieldChar { FieldCharType = FieldCharValues.Separate }),
                        Text("Jane Citizen"),
                        new Run(new FieldChar { FieldCharType = FieldCharValues.End }),
                        Text(",")),
                    new Paragraph(new SimpleField(Text("14/12/2026")) { Instruction = " DATE \\@ \"dd/MM/yyyy\" " },
                        Text(" page "), new SimpleField(Text("1")) { Instruction = " PAGE " }),
                    new SdtBlock(new SdtProperties(new SdtAlias { Val = "Matter" }), new SdtContentBlock(new Paragraph(Text("Matter 1001")))),
                    new Paragraph(Text("Ref: "), new SdtRun(new SdtProperties(new SdtAlias { Val = "Ref" }), new SdtContentRun(Text("M-1001")))),
                    new Paragraph(Text("See Error! Book"), Text("mark not defined. above"))));
                AddCustomXml(main, "http://schemas.leap.example/matter", "<matter xmlns=\"http://schemas.leap.example/matter\"><id>1001</id></matter>");
                AddCustomXml(main, "urn:other-vendor", "<other xmlns=\"urn:other-vendor\"/>");
            }

            return path;
        }

        private static Run Text(string text) => new Run(new Text(text) { Space = SpaceProcessingModeValues.Preserve });

        private static void AddCustomXml(MainDocumentPart main, string schema, string xml)
        {
            var part = main.AddCustomXmlPart(CustomXmlPartType.CustomXml);
            using (var writer = new StreamWriter(part.GetStream(FileMode.Create)))
            {
                writer.Write(xml);
            }

            var props = part.AddNewPart<CustomXmlPropertiesPart>();
            props.DataStoreItem = new DataStoreItem(new SchemaReferences(new SchemaReference { Uri = schema })) { ItemId = "{" + System.Guid.NewGuid().ToString().ToUpper() + "}" };
        }

        public static string BodyText(string path)
        {
            using (var doc = WordprocessingDocument.Open(path, false))
            {
                return string.Join("\n", doc.MainDocumentPart.Document.Body.Elements().Select(p => string.Concat(p.Descendants<Text>().Select(t => t.Text))));
            }
        }
    }
}
