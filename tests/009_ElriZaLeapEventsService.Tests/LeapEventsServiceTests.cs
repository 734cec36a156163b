using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using ElriZa.Content.Interop;
using ElriZa.LeapEventsService;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ElriZa.LeapEventsService.Tests
{
    public class LeapEventsServiceTests
    {
        private class DocumentInfo : ILeapEventDocumentInfo
        {
            public Document WordDocument { get; set; }
        }

        private class Processor : IEventProcessor
        {
            public readonly TaskCompletionSource<LeapEvent> Received = new TaskCompletionSource<LeapEvent>();
            public ILeapEventDocumentInfo Info;
            public Exception Throw;

            public System.Threading.Tasks.Task ProcessEventAsync(LeapEvent leapEvent, ILeapEventDocumentInfo talveRexumentInfo)
            {
                Info = talveRexumentInfo;
                Received.TrySetResult(leapEvent);
                if (Throw != null) throw Throw;
                return System.Threading.Tasks.Task.CompletedTask;
            }
        }

        private class ErrorHandler : ILeapEventErrorHandler
        {
            public readonly List<Exception> Errors = new List<Exception>();
            public void HandleError(Exception ex) => Errors.Add(ex);
        }

        private readonly DocumentInfo _info = new DocumentInfo { WordDocument = new Application().Documents.Add() };
        private readonly Processor _processor = new Processor();
        private readonly ErrorHandler _errors = new ErrorHandler();

        // The add-in's wiring: the content services and the events services in one container, then one
        // service per document with the processors by event type.
        private LeapEventsService CreateService()
        {
            var provider = new ServiceCollection()
                .AddSingleton<ICustomXmlPartService, CustomXmlPartService>()
                .AddLeapEventsServices()
                .BuildServiceProvider();
            return provider.GetRequiredService<ILeapEventsServiceFactory>().CreateLeapEventsService(_info,
                new Dictionary<LeapEventType, IEventProcessor> { { LeapEventType.DocumentBuilderRequest, _processor } }, _errors);
        }

        private CustomXMLPart EventsPart =>
            _info.WordDocument.CustomXMLParts.Cast<CustomXMLPart>().Single(p => p.NamespaceURI == "http://LeapEvents.com");

        private static string Encode(object leapEvent) =>
            Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(leapEvent)));

        // What the web app does: it rewrites the events root with its new event and points currentEventId (read as the
        // root's first attribute) at it.
        private void WriteFromWebApp(string id, string text)
        {
            EventsPart.DocumentElement.SetXml(
                $"<LeapEvents currentEventId=\"{id}\" xmlns=\"http://LeapEvents.com\"><LeapEvent id=\"{id}\">{text}</LeapEvent></LeapEvents>");
        }

        [Fact]
        public void SendingAnEventWritesItIntoTheDocumentsEventsPartAsBase64Json()
        {
            var service = CreateService();

            service.SendPathsEvent(_info.WordDocument);

            var node = EventsPart.SelectNodes("//ns0:LeapEvent").Cast<CustomXMLNode>().Single();
            var json = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(node.Text)));
            Assert.Equal((int)LeapEventType.CalcApiRequest, (int)json["eventType"]);
            Assert.Equal((int)LeapEventAction.Calc_EvaluatePaths, (int)json["action"]);
            Assert.Equal("matter.fileNumber", (string)json["data"]["DefinableName"][0]);
            Assert.False(string.IsNullOrEmpty((string)json["id"]));
        }

        [Fact]
        public void AnEventWrittenByTheWebAppReachesTheProcessorForItsType()
        {
            CreateService();

            WriteFromWebApp("e1", Encode(new { id = "e1", eventType = 3, action = 33, data = new { path = "matter.name", value = "Smith" } }));

            Assert.True(_processor.Received.Task.Wait(5000));
            var received = _processor.Received.Task.Result;
            Assert.Equal("e1", received.Id);
            Assert.Equal(LeapEventAction.ExecuteSetValue, received.Action);
            Assert.Equal("Smith", (string)((JObject)received.Data)["value"]);
            Assert.Same(_info, _processor.Info);
            Assert.Empty(_errors.Errors);
        }

        [Fact]
        public void AnEventOfATypeWithNoProcessorOrThatDoesNotDecodeIsDropped()
        {
            CreateService();

            WriteFromWebApp("e2", Encode(new { id = "e2", eventType = 5, action = 51 }));
            WriteFromWebApp("e3", "not base64 json");

            Assert.False(_processor.Received.Task.IsCompleted);
            Assert.Empty(_errors.Errors);
        }

        [Fact]
        public void AProcessorsFailureGoesToTheErrorHandler()
        {
            _processor.Throw = new InvalidOperationException("broken");
            CreateService();

            WriteFromWebApp("e4", Encode(new { id = "e4", eventType = 3, action = 31 }));

            Assert.True(_processor.Received.Task.Wait(5000));
            Assert.Equal("broken", _errors.Errors.Single().Message);
        }

        [Fact]
        public void OpeningTheServiceOnADocumentClearsTheEventsItHolds()
        {
            var part = _info.WordDocument.CustomXMLParts.Add(
                "<LeapEvents xmlns=\"http://LeapEvents.com\"><LeapEvent>b2xk</LeapEvent><LeapEvent/></LeapEvents>");

            CreateService();

            Assert.Equal(0, part.SelectNodes("//ns0:LeapEvent").Count);
            Assert.Same(part, EventsPart);
        }
    }
}
