using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using ElriZa.Content.Models;
using ElriZa.Content.OpenXmlUpdate;
using ElriZa.Content.Repository;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace ElriZa.Content.Tests
{
    public class OpenXmlUpdateTests
    {
        private const string FieldXPath = "/ns0:AlbeRels[1]/ns0:AlbeRel-1[1]";

        // A bound field is built with TextFieldService, then the Word Online adapter takes its binding off (rich
        // text) and puts it back (plain text, bound to the fields part by its store item id).
        [Fact]
        public void UpdatesTheFieldsOfADocxForWordOnlineAndBack()
        {
            using (var ms = RepositoryTests.NewDocx())
            {
                using (var doc = WordprocessingDocument.Open(ms, true))
                {
                    new EntityRepository<AlbeRel, WordProcessingDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), new WordProcessingDocumentDataStore(doc))
                        .AddOrUpdate(new AlbeRel { Id = "1", Mapping = "matter.client", Value = "Jane" }, "1");
                    ITextFieldService texts = new TextFieldService();
                    var field = texts.CreateRunContentControl("matter.client", "{\"Id\":\"1\",\"type\":\"AlbeRel\",\"xPath\":\"" + FieldXPath + "\"}");
                    texts.AddBinding(field, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace, FieldXPath);
                    doc.MainDocumentPart.Document.Body.GetFirstChild<Paragraph>().Append(field);
                    doc.MainDocumentPart.Document.Save();
                }
                var adapter = new WordOnlineAdapterService();
                using (var doc = WordprocessingDocument.Open(ms, true))
                {
                    adapter.RemoveBindingAndConvertToRichText(doc);
                    var sdt = doc.MainDocumentPart.Document.Descendants<SdtRun>().Single();
                    Assert.Null(sdt.SdtProperties.GetFirstChild<DataBinding>());
                    Assert.Null(sdt.SdtProperties.GetFirstChild<SdtContentText>());
                    doc.MainDocumentPart.Document.Save();
                }
                using (var doc = WordprocessingDocument.Open(ms, true))
                {
                    adapter.AddBindingAndConvertToPlainText(doc);
                    var sdt = doc.MainDocumentPart.Document.Descendants<SdtRun>().Single();
                    var binding = sdt.SdtProperties.GetFirstChild<DataBinding>();
                    var fieldsPart = doc.MainDocumentPart.CustomXmlParts.Single();

                    Assert.Equal(FieldXPath, binding.XPath.Value);
                    Assert.Equal(fieldsPart.CustomXmlPropertiesPart.DataStoreItem.ItemId.Value, binding.StoreItemId.Value);
                    Assert.NotNull(sdt.SdtProperties.GetFirstChild<SdtContentText>());
                }
            }
        }

        [Fact]
        public void BuildsABillTableWithItsStylesAndTotals()
        {
            using (var ms = RepositoryTests.NewDocx())
            using (var doc = WordprocessingDocument.Open(ms, true))
            {
                var fields = new EntityRepository<AlbeRel, WordProcessingDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), new WordProcessingDocumentDataStore(doc));
                var columns = new List<ColumnInfo>
                {
                    new ColumnInfo { Id = "c1", HeaderText = "Item", ColumnName = "Item", JsPath = "Item", Xpath = "/ns0:LEAPWordTableFields[1]/ns0:LEAPTableField-t1[1]/ns0:Value[1]/ns0:Item[1]/ns0:Item[1]", Width_Dxa = 4000 },
                    new ColumnInfo { Id = "c2", HeaderText = "Amount", ColumnName = "Amount", JsPath = "Amount", Width_Dxa = 2000, Alignment = ColumnAlignment.Right,
                        HasTotal = true, TotalJsPath = "bill.total", TotalXPath = "/ns0:AlbeRels[1]/ns0:AlbeRel-c2[1]", Format = "!#,##0.00", DataType = "number" }
                };
                var tables = new TableFieldService(new TextFieldService());
                var styles = new WordStylesService();

                var table = tables.CreateTableField("t1", columns, "bill.items", "/ns0:LEAPWordTableFields[1]/ns0:LEAPTableField-t1[1]", WordStylesService.LEAPWORDBILL_TABLE_STYLE, 6000);
                var footer = tables.CreateFooterRow(columns, fields);
                styles.AddLeapWordBillStyles(doc);
                styles.AddLeapWordBillStyles(doc);

                Assert.Equal(new[] { "Item", "Amount" }, table.Elements<TableRow>().First().Descendants<Text>().Select(t => t.Text));
                Assert.NotNull(table.Descendants<SdtRow>().FirstOrDefault());
                Assert.Equal("bill.total", fields.Get("c2").Mapping);
                Assert.Single(footer.Descendants<SdtRun>());
                Assert.True(styles.IsStyleExists(doc, WordStylesService.LEAPWORDBILL_TABLE_STYLE));
                Assert.Equal(2, doc.MainDocumentPart.StyleDefinitionsPart.Styles.Elements<Style>().Count());
            }
        }
    }
}
