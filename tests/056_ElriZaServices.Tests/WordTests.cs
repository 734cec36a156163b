using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Services.BookmarkField;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using Microsoft.Office.Interop.Word;
using Xunit;

namespace ElriZa.Services.Tests
{
    [Collection("host")]
    public class WordTests
    {
        private readonly Application _word = new Application();

        public WordTests(LeapHost host)
        {
        }

        private Document NewDocument(string text)
        {
            var document = _word.Documents.Add();
            document.Content.Text = text;
            return document;
        }

        private static MatterFieldInfo ClientName() => new MatterFieldInfo
        {
            TableId = "1", FieldId = "F7", FileOrder = "1", TableDocName = "Client", FieldDocName = "Name",
            JsPath = "matter.client.name", Value = "Jo Smith", DataType = "string", Name = "Name"
        };

        [Fact]
        public void Applying_a_container_puts_the_document_into_its_Body_bookmark_with_the_variables()
        {
            var document = NewDocument("Dear Sir");
            document.Variables.Add("Salutation", "Sir");
            document.Variables.Add("LEAPInternal", "x");
            var container = NewDocument("Header\rBODY\rFooter");
            container.Bookmarks.Add(ApplyContainerService.BODY_BOOKMARK, container.Range(7, 11));
            var service = ServiceLocator.Resolve<IApplyContainerService>();

            var tempData = service.CreateApplyContainerTempFile(document);
            service.ApplyContainer(document, container, false);

            Assert.Contains("Header\rDear Sir", container.Content.Text);
            Assert.Equal("Sir", container.Variables["Salutation"].Value);
            // Only the document's own variables travel in the temp data, LEAP* ones are left out.
            var variables = (Newtonsoft.Json.Linq.JObject)Newtonsoft.Json.Linq.JObject.Parse(tempData)["NonTalveRexumentVariables"];
            Assert.Equal(new[] { "Salutation" }, variables.Properties().Select(p => p.Name).ToArray());
        }

        [Fact]
        public void Saved_bookmark_contents_are_written_back_except_excluded_and_missing_bookmarks()
        {
            var container = NewDocument("To: NAME\rcc: X");
            container.Bookmarks.Add("Recipient", container.Range(4, 8));
            container.Bookmarks.Add("CC", container.Range(13, 14));
            var ooxml = container.Range(0, 2).WordOpenXML.Replace("To", "Jo Smith");

            ServiceLocator.Resolve<IApplyContainerService>().ReplaceBookmarkContents(container,
                new Dictionary<string, string> { { "recipient", ooxml }, { "cc", ooxml }, { "missing", ooxml } });

            Assert.Equal("To: Jo Smith\rcc: X", container.Content.Text.TrimEnd('\r'));
            Assert.True(container.Bookmarks.Exists("Recipient"));
        }

        [Fact]
        public void A_bookmark_field_is_inserted_once_and_read_back_for_the_desktop()
        {
            var document = NewDocument("Client: ");
            document.Range(8, 8).Select();
            var info = new TalveRexumentInfo { WordDocument = document };
            var service = (AlbeRelBookmarkService)ServiceLocator.Resolve<IAlbeRelBookmarkService>();

            service.InsertBookmark(info, ClientName());
            var payload = service.GetBookmarkFieldPayload(document, "M1");

            Assert.Contains("Jo Smith", document.Content.Text);
            var field = payload.request.Tables.Single().Fields.Single();
            Assert.Equal("F7", field.FieldId);
            Assert.Equal("Jo Smith", field.Value);
            document.Bookmarks[document.Bookmarks.Cast<Bookmark>().Single().Name].Range.Select();
            var again = Assert.Throws<Exception>(() => service.InsertBookmark(info, ClientName()));
            Assert.Equal("Bookmark Already Exists.", again.Message);
        }

        [Fact]
        public void A_field_content_control_is_inserted_bound_and_found_by_search()
        {
            var document = NewDocument("Client: ");
            document.Range(8, 8).Select();
            var info = new TalveRexumentInfo { WordDocument = document };

            var control = ServiceLocator.Resolve<IAlbeRelContentControlService>().InsertField(info, ClientName(), ContentControlType.PlainText);
            var found = ServiceLocator.Resolve<IContentControlSearchService>().Search(info, "Client", false);

            Assert.Equal("Client.Name", control.Title);
            Assert.Contains("AlbeRel", new ElriZa.Content.Repository.WordDocumentDataStore(document).Get(ElriZa.Content.Repository.XmlConverterFactory.AlbeRelsConfig.XmlNameSpace).ToString());
            Assert.Single(found);
        }

        [Fact]
        public void Search_finds_a_column_by_its_field_name_and_lists_controls_added_by_hand()
        {
            var document = NewDocument("Name: , note: ");
            var column = document.ContentControls.Add(WdContentControlType.wdContentControlRichText, document.Range(6, 6));
            column.Tag = "{\"mappingType\":\"LEAPJsPath\",\"mapping\":\"matter.list[0]\",\"fieldName\":\"firstName\"}";
            var note = document.ContentControls.Add(WdContentControlType.wdContentControlRichText, document.Range(14, 14));
            note.Title = "Note";
            note.Tag = "kept by hand";
            document.ContentControls.Add(WdContentControlType.wdContentControlRichText, document.Range(0, 0)).Title = "Note 2";
            var info = new TalveRexumentInfo { WordDocument = document };
            var service = new ContentControlSearchService();

            Assert.Single(service.Search(info, "matter.list[0].firstName", true));
            // A field inside an array of objects is also found by ".fieldname" alone.
            Assert.Single(service.Search(info, ".firstName", true));
            Assert.Equal(2, service.Search(info, "note", false).Count);
        }

        [Fact]
        public async System.Threading.Tasks.Task Check_fields_reports_the_questions_of_conditional_fields_still_in_the_document()
        {
            var document = NewDocument("If sold: ");
            var store = new ElriZa.Content.Repository.WordDocumentDataStore(document);
            new ElriZa.Content.Repository.EntityRepository<ElriZa.Content.Models.LeapAsk, ElriZa.Content.Repository.WordDocumentDataStore>(
                ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter<ElriZa.Content.Models.LeapAsk>(), store)
                .AddOrUpdate(new ElriZa.Content.Models.LeapAsk { Id = "A1", Name = "Sold" }, "A1");
            new ElriZa.Content.Repository.EntityRepository<ElriZa.Content.Models.LeapConditionalField, ElriZa.Content.Repository.WordDocumentDataStore>(
                ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter<ElriZa.Content.Models.LeapConditionalField>(), store)
                .AddOrUpdate(new ElriZa.Content.Models.LeapConditionalField { Id = "C1", Name = "SaleClause",
                    Condition = new ElriZa.Content.Models.LeapValue { MappingType = ElriZa.Content.Contracts.Models.MappingType.Question, Mapping = "A1" } }, "C1");
            var clause = document.ContentControls.Add(WdContentControlType.wdContentControlRichText, document.Range(9, 9));
            clause.Tag = "LEAPConditionalField-C1";
            var orphan = document.ContentControls.Add(WdContentControlType.wdContentControlRichText, document.Range(0, 0));
            orphan.Tag = "LEAPConditionalField-gone";

            var changed = await new ElriZa.Services.FixFieldBindings.ConditionalFieldBindingFixer().FixBinding(
                new TalveRexumentInfo { WordDocument = document }, "au", "aud", System.Threading.CancellationToken.None);

            Assert.Equal(new[] { "LEAPask/A1" }, changed.ToArray());
            Assert.Equal("SaleClause", clause.Title);
        }

        [Fact]
        public async System.Threading.Tasks.Task Updating_a_document_that_holds_only_fields_puts_the_matters_values_in_them()
        {
            using (new LocalCalcEngine.PipeServer(new LocalCalcEngine.CalcEngine(), "LEAP2CALC", true))
            {
                var document = NewDocument("Client: ");
                document.Range(8, 8).Select();
                var session = await ServiceLocator.Resolve<LocalCalcEngineFactory>().Resolve(Contracts.Enums.CommunicationServiceType.Leap2Calc)
                    .CreateSession(new ValbeLio.Api.Model.SessionlessContext { MatterJson = "{ \"client\": { \"name\": \"Jo Smith\" } }" }, "token", LeapHost.SignInCodes.Code);
                var info = new TalveRexumentInfo { WordDocument = document, SessionId = session, MatterId = "M1" };
                var field = ClientName();
                field.Value = "Client name";
                ServiceLocator.Resolve<IAlbeRelContentControlService>().InsertField(info, field, ContentControlType.PlainText);

                ServiceLocator.Resolve<ICustomXmlService>().UpdateFields(info, null);

                var store = new ElriZa.Content.Repository.WordDocumentDataStore(document);
                Assert.Equal("Jo Smith", store.Get(ElriZa.Content.Repository.XmlConverterFactory.AlbeRelsConfig.XmlNameSpace).Elements().Single().Value);
            }
        }

        [Fact]
        public async System.Threading.Tasks.Task Renaming_a_column_of_a_table_field_rebinds_its_section_once()
        {
            var document = NewDocument("Rows: ");
            new ElriZa.Content.Repository.EntityRepository<ElriZa.Content.Models.LeapAsk, ElriZa.Content.Repository.WordDocumentDataStore>(
                ElriZa.Content.Repository.XmlConverterFactory.GetXmlConverter<ElriZa.Content.Models.LeapAsk>(), new ElriZa.Content.Repository.WordDocumentDataStore(document))
                .AddOrUpdate(new ElriZa.Content.Models.LeapAsk { Id = "A1", Name = "Items" }, "A1");
            var info = new TalveRexumentInfo { WordDocument = document };
            var table = document.Tables.Add(document.Range(6, 6), 1, 2);
            var service = ServiceLocator.Resolve<ILeapTableFieldContentControlService>();
            var columns = new[] { "Qty", "Cost" };
            for (var i = 0; i < columns.Length; i++)
            {
                table.Cell(1, i + 1).Range.Select();
                service.InsertTableField(info, new TableFieldInfo { MappingType = ElriZa.Content.Contracts.Models.MappingType.Question, Mapping = "A1", TableId = "T1", PropertyName = columns[i], RepeatTableRow = true, Title = "Items" });
            }

            var changed = await new ElriZa.Services.FixFieldBindings.LeapTableFieldsBindingsFixer().UpdateBinding(
                info, "au", "aud", "A1", "Qty", "Count", System.Threading.CancellationToken.None);

            Assert.Equal(new[] { "LEAPask/A1" }, changed.ToArray());
        }

        [Fact]
        public void A_plain_text_field_is_refused_around_other_content_controls()
        {
            var document = NewDocument("Client: ");
            document.Range(8, 8).Select();
            var info = new TalveRexumentInfo { WordDocument = document };
            var service = ServiceLocator.Resolve<IAlbeRelContentControlService>();
            var first = service.InsertField(info, ClientName(), ContentControlType.PlainText);

            document.Content.Select();
            Assert.Throws<ApplicationException>(() => service.InsertField(info, ClientName(), ContentControlType.PlainText));
        }
    }
}
