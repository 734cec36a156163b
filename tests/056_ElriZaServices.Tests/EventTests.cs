using System;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Content.Repository;
using ElriZa.LeapEventsService;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.RenraRia.Helpers;
using ElriZa.Utilities.Extensions;
using LocalCalcEngine;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using ValbeLio.Api.Model;
using Xunit;

namespace ElriZa.Services.Tests
{
    /// <summary>
    /// Events a document builder writes into a document, answered through the desktop program's
    /// calculation engine (the stand-in, on the two pipes the services are registered with).
    /// </summary>
    [Collection("host")]
    public class EventTests
    {
        private const string Matter = "{ \"id\": \"M1\", \"fileNumber\": \"2024/001\", \"client\": { \"name\": \"Jo Smith\" } }";

        private readonly LeapHost _host;

        public EventTests(LeapHost host)
        {
            _host = host;
        }

        private async Task<TalveRexumentInfo> OpenDocument(CalcEngine engine)
        {
            _host.SignInUser();
            var engineService = ServiceLocator.Resolve<LocalCalcEngineFactory>().Resolve(CommunicationServiceType.Leap2Calc);
            var sessionId = await engineService.CreateSession(new SessionlessContext { MatterJson = Matter }, "token", LeapHost.SignInCodes.Code);
            return new TalveRexumentInfo { WordDocument = new Application().Documents.Add(), SessionId = sessionId, MatterId = "M1" };
        }

        /// <summary>The events written back into the document's events part.</summary>
        private static JObject[] Responses(Document document)
        {
            var part = new WordDocumentDataStore(document).Get("http://LeapEvents.com");
            return part.Elements().Select(e => JObject.Parse(e.Value.Base64Decode())).ToArray();
        }

        private static LeapEvent Event(LeapEventAction action, object data) =>
            new LeapEvent { Id = Guid.NewGuid().ToString(), EventType = LeapEventType.DocumentBuilderRequest, Action = action, Data = data };

        [Fact]
        public async Task A_calc_event_is_answered_with_the_evaluated_paths()
        {
            var engine = new CalcEngine();
            using (new PipeServer(engine, "LEAP2CALC", true))
            {
                var info = await OpenDocument(engine);
                var request = Event(LeapEventAction.EvaluatePaths, new { paths = new[] { "matter.client.name", "matter.fileNumber" } });

                await ServiceLocator.Resolve<ICalcApiEventProcessor>().ProcessEventAsync(request, info);

                var response = Responses(info.WordDocument).Single();
                Assert.Equal(request.Id, (string)response["correlationId"]);
                Assert.Equal(new[] { "Jo Smith", "2024/001" }, response["data"].Select(r => (string)r["Result"] ?? (string)r["result"]).ToArray());
                Assert.Equal(LeapHost.SignInCodes.Code, (string)engine.LastHeaders["LeapDataType"]);
            }
        }

        [Fact]
        public async Task A_calc_event_for_a_session_the_engine_lost_is_answered_with_the_error()
        {
            var engine = new CalcEngine();
            using (new PipeServer(engine, "LEAP2CALC", true))
            {
                var info = new TalveRexumentInfo { WordDocument = new Application().Documents.Add(), SessionId = Guid.NewGuid().ToString() };

                await ServiceLocator.Resolve<ICalcApiEventProcessor>().ProcessEventAsync(Event(LeapEventAction.EvaluatePaths, new { paths = new[] { "matter.fileNumber" } }), info);

                Assert.NotNull(Responses(info.WordDocument).Single()["data"]["error"]);
            }
        }

        [Fact]
        public async Task A_new_definable_table_event_is_created_in_the_calc_session_and_answered()
        {
            var engine = new CalcEngine();
            using (new PipeServer(engine, "LEAP2CALC", true))
            using (new PipeServer(engine, PipeNameHelper.BuildFullPipeName("AUTO2DESIGNCALCPROXY"), false))
            {
                var info = await OpenDocument(engine);
                // The content API knows the class, so the new row gets its display order there.
                _host.Apis.Store["content/au/test/Content/tables/content/Witness"] = JObject.Parse("{ 'tableId': 'Witness', 'jsName': 'Witness', 'layouts': [] }");
                var request = Event(LeapEventAction.ExecuteNewDefinableTable,
                    new { sessionId = info.SessionId, matterId = "M1", definableTableClassName = "Witness", value = new { name = "Bo Lee" }, saveToServer = true });

                await ServiceLocator.Resolve<IDocumentBuilderEventProcessor>().ProcessEventAsync(request, info);
                var created = Responses(info.WordDocument).Single();

                Assert.True("ok" == (string)created["data"]["status"], created.ToString());
                Assert.Equal("Bo Lee", (string)created["data"]["result"]["name"]);
                Assert.False(string.IsNullOrEmpty((string)created["data"]["result"]["__id"]));
            }
        }

        [Fact]
        public async Task Updating_the_fields_shows_the_matters_values_in_the_documents_text()
        {
            using (new PipeServer(new CalcEngine(), "LEAP2CALC", true))
            {
                var info = await OpenDocument(null);
                info.WordDocument.Content.Text = "Client: ";
                info.WordDocument.Range(8, 8).Select();
                var store = new WordDocumentDataStore(info.WordDocument);
                // The document holds each part that the update reads (an empty one where it has no entries).
                foreach (var config in new[] { XmlConverterFactory.LeapTableFieldsConfig, XmlConverterFactory.LeapAsksConfig, XmlConverterFactory.LeapFunctionsConfig,
                    XmlConverterFactory.LeapConditionalFieldsConfig, XmlConverterFactory.LeapTemplateDataConfig, XmlConverterFactory.LeapBookmarkFieldsConfig })
                    store.Save(config, new System.Xml.Linq.XElement((System.Xml.Linq.XNamespace)config.XmlNameSpace + config.RootElemenName).ToString(), true);
                ServiceLocator.Resolve<ElriZa.Services.ContentControls.IAlbeRelContentControlService>().InsertField(info, new ElriZa.Services.ContentControls.MatterFieldInfo
                {
                    TableId = "1", FieldId = "F7", FileOrder = "1", TableDocName = "Client", FieldDocName = "Name",
                    JsPath = "matter.client.name", Value = "Client name", DataType = "string", Name = "Name"
                }, ElriZa.Services.ContentControls.ContentControlType.PlainText);

                ServiceLocator.Resolve<ICustomXmlService>().UpdateFields(info, null);

                Assert.Equal("Client: Jo Smith", info.WordDocument.Content.Text);
            }
        }

        [Fact]
        public async Task A_set_value_event_without_data_is_answered_with_an_error()
        {
            var info = new TalveRexumentInfo { WordDocument = new Application().Documents.Add(), SessionId = "S" };

            await ServiceLocator.Resolve<IDocumentBuilderEventProcessor>().ProcessEventAsync(Event(LeapEventAction.ExecuteSetValue, null), info);

            var response = Responses(info.WordDocument).Single();
            Assert.Equal("error", (string)response["data"]["status"]);
        }
    }
}
