using DocumentFormat.OpenXml.Packaging;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Utilities.Extensions;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;
using W = DocumentFormat.OpenXml.Wordprocessing;
using Word = Microsoft.Office.Interop.Word;

namespace ElriZa.Content.Tests
{
    public class RepositoryTests
    {
        internal static MemoryStream NewDocx()
        {
            var ms = new MemoryStream();
            using (var doc = WordprocessingDocument.Create(ms, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
                doc.AddMainDocumentPart().Document = new W.Document(new W.Body(new W.Paragraph()));
            return ms;
        }

        private static EntityRepository<T, WordProcessingDocumentDataStore> Repo<T>(WordprocessingDocument doc) =>
            new EntityRepository<T, WordProcessingDocumentDataStore>(XmlConverterFactory.GetXmlConverter<T>(), new WordProcessingDocumentDataStore(doc));

        [Fact]
        public void WritesEntitiesIntoTheDocxCustomXmlAndReadsThemBack()
        {
            using (var ms = NewDocx())
            {
                using (var doc = WordprocessingDocument.Open(ms, true))
                {
                    var fields = Repo<AlbeRel>(doc);
                    fields.AddOrUpdate(new AlbeRel { Id = "1", Mapping = "matter.client", Value = "Jane" }, "1");
                    fields.AddOrUpdate(new AlbeRel { Id = "2", Mapping = "matter.amount", Format = "!#,##0" }, "2");
                    fields.AddOrUpdate(new AlbeRel { Id = "1", Mapping = "matter.client", Value = "Jane Citizen" }, "1");
                    Repo<TalveRexumentData>(doc).Save(new TalveRexumentData { Region = "AU", TemplateId = "T1" });
                    var table = new LeapTableField { Id = "t1", Mapping = "matter.items" };
                    table.FieldFormatList.Add("Amount", "!#,##0.00");
                    Repo<LeapTableField>(doc).AddOrUpdate(table, "t1");
                    new LeapAskService(Repo<LeapAsk>(doc)).Save(new List<LeapAsk> { new LeapAsk { Id = "q1", Name = "Client" } },
                        new List<LeapAskGroup> { new LeapAskGroup { Id = "g1", Name = "Parties" } }, "Questions");
                }
                using (var doc = WordprocessingDocument.Open(ms, false))
                {
                    var fields = Repo<AlbeRel>(doc);
                    var raw = new WordProcessingDocumentDataStore(doc).Get(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
                    var asks = new LeapAskService(Repo<LeapAsk>(doc));

                    Assert.Equal(new[] { "1", "2" }, fields.List().Select(f => f.Id));
                    Assert.Equal("Jane Citizen", fields.Get("1").Value);
                    Assert.Null(fields.Get("3"));
                    Assert.Equal("LEAPJsPath", raw.Elements().First().Attribute("MappingType").Value);   // as 019 and the tags read it
                    Assert.Equal(("AU", "T1"), (Repo<TalveRexumentData>(doc).GetSingleEntity().Region, Repo<TalveRexumentData>(doc).GetSingleEntity().TemplateId));
                    Assert.Equal("Client", asks.GetAsks().Single().Name);
                    Assert.Equal("!#,##0.00", Repo<LeapTableField>(doc).Get("t1").FieldFormatList["Amount"]);
                    Assert.Equal("Parties", asks.GetLeapAskGroups().Single().Name);
                    Assert.Equal("Questions", asks.GetHeader());
                }
            }
        }

        [Fact]
        public void RemovesEntitiesAndRefusesListCallsOnASingleEntityPart()
        {
            using (var ms = NewDocx())
            using (var doc = WordprocessingDocument.Open(ms, true))
            {
                var fields = Repo<AlbeRel>(doc);
                fields.Save(new List<AlbeRel> { new AlbeRel { Id = "1" }, new AlbeRel { Id = "2" }, new AlbeRel { Id = "3" } });
                fields.Remove("1", "3");

                Assert.Equal("2", fields.List().Single().Id);
                Assert.Throws<System.InvalidOperationException>(() => Repo<TalveRexumentData>(doc).List());
                Assert.Throws<System.InvalidOperationException>(() => fields.GetSingleEntity());
            }
        }

        // As 040's conditional-field window joins it: the service writes the field into the live document's
        // custom XML (Word stand-in) and names, fills and removes its content control.
        [Fact]
        public void KeepsConditionalFieldsInALiveDocument()
        {
            var document = new Word.Application().Documents.Add();
            document.Content.Text = "Dear client";
            var service = new ConditionalFieldContentControlService();
            var field = new LeapConditionalField { Id = "7", Name = "Greeting", DefaultValue = "<text>Hello</text>".Base64Encode(),
                ConditionalValues = { new ConditionalValue { Test = "VIC", Value = "<text>G'day</text>".Base64Encode() } } };

            service.AddConditionalFieldControl(document, field, document.Range(0, 4));
            service.UpdateContentControlName(document, "7", "Salutation");
            field.ValueIndex = 0;
            service.AddOrUpdateConditionalFieldCustomXml(document, field);
            service.LoadConditionalValues(document);
            var control = service.GetConditionalContentControl(document, "7");
            var stored = new EntityRepository<LeapConditionalField, WordDocumentDataStore>(
                XmlConverterFactory.GetXmlConverter<LeapConditionalField>(), new WordDocumentDataStore(document)).Get("7");

            Assert.Equal(("LEAPConditionalField_7", "Salutation", "G'day"), (control.Tag, control.Title, control.Range.Text));
            Assert.Equal(("VIC", 0), (stored.ConditionalValues.Single().Test, stored.ValueIndex));
            service.RemoveConditionalFieldControl(document, "7");
            Assert.Null(service.GetConditionalContentControl(document, "7"));
            Assert.Empty(new WordDocumentDataStore(document).Get(XmlConverterFactory.LeapConditionalFieldsConfig.XmlNameSpace).Elements());
        }

        // A table field written before FileOrder existed counts as file order 1, as GetFieldsToReplace lists it.
        [Fact]
        public void ReplacesTheReferencesOfAnOlderTableField()
        {
            var store = new WordDocumentDataStore(new Word.Application().Documents.Add());
            store.Save(XmlConverterFactory.AlbeRelsConfig, "<ns0:AlbeRels xmlns:ns0='http://TalveRexumentFields.com'><ns0:AlbeRel-1 Id='1' MappingType='LEAPJsPath' TableId='t1' FieldId='f1' FieldName='Fees.amount' Mapping='fees[0].amount' /></ns0:AlbeRels>");
            var service = new CustomXmlPartService();

            Assert.Equal(new[] { "f1" }, service.GetFieldsToReplace(store, "t1", "1"));
            service.ReplaceReferences(store, "t1", "1", "t2", "2", new Dictionary<string, string> { ["f1"] = "costs[0].amount" }, "Costs");

            var field = store.Get(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace).Elements().Single();
            Assert.Equal(("t2", "2", "costs[0].amount", "Costs.amount"),
                ((string)field.Attribute("TableId"), (string)field.Attribute("FileOrder"), (string)field.Attribute("Mapping"), (string)field.Attribute("FieldName")));
        }
    }
}
