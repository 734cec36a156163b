using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace ElriZa.Content.Tests
{
    public class DocumentPartsTests
    {
        [Fact]
        public void RunContentControlHoldsItsPlainTextInATextRun()
        {
            var sdt = new TextFieldService().CreateRunContentControl("matter.client", "{}", "Smith & Co");

            Assert.Equal("Smith & Co", sdt.Descendants<Text>().Single().Text);
        }

        [Fact]
        public void RemovingTheDataSourceLeavesOneSettingsElement()
        {
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".docx");
            try
            {
                using (var ms = RepositoryTests.NewDocx())
                using (var doc = WordprocessingDocument.Open(ms, true))
                {
                    doc.MainDocumentPart.AddNewPart<DocumentSettingsPart>().Settings =
                        new Settings(new Zoom { Percent = "100" }, new MailMerge(new MainDocumentType { Val = MailMergeDocumentValues.FormLetter }));
                    doc.SaveAs(path).Dispose();
                }

                new CustomXmlPartOpenXmlService().RemoveDatasourceUsingOpenXml(path);

                using (var doc = WordprocessingDocument.Open(path, false))
                {
                    var settings = doc.MainDocumentPart.DocumentSettingsPart.Settings;
                    Assert.Empty(settings.Elements<Settings>());
                    Assert.Empty(settings.Descendants<MailMerge>());
                    Assert.Equal("100", settings.GetFirstChild<Zoom>().Percent.Value);
                }
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void AddingTheAddInTwiceKeepsOnePartAndOnePane()
        {
            using (var ms = RepositoryTests.NewDocx())
            using (var doc = WordprocessingDocument.Open(ms, true))
            {
                var service = new CustomXmlPartOpenXmlService();
                service.AddWebExtensions(doc, "app-1");
                service.AddWebExtensions(doc, "app-1");

                Assert.Single(doc.WebExTaskpanesPart.GetPartsOfType<WebExtensionPart>());
                Assert.Single(doc.WebExTaskpanesPart.Taskpanes.Elements<DocumentFormat.OpenXml.Office2013.WebExtentionPane.WebExtensionTaskpane>());
            }
        }

        [Fact]
        public void AWorkbookGetsANewPartForItsFirstEntity()
        {
            using (var ms = new MemoryStream())
            using (var book = SpreadsheetDocument.Create(ms, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
            {
                book.AddWorkbookPart().Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
                var store = new SpreadsheetDocumentDataStore(book);

                new EntityRepository<AlbeRel, SpreadsheetDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), store)
                    .AddOrUpdate(new AlbeRel { Id = "1", Mapping = "matter.client", Value = "Jane" }, "1");

                Assert.True(store.HasElements(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace));
            }
        }
    }
}
