/*
 * Runs the EvaluatePaths action of incoming Leap events and replies with a WriteBack event linked
 * to the source event by CorrelationId. ProcessEventAsync dispatches on the action.
 * EvaluatePathsAsync converts the payload to a typed request and has the Design or Playback
 * calculation service evaluate it. Exceptions during that evaluation are logged and become an
 * error object, so a reply is still sent to the Word document.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ValbeLio.Api.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ElriZa.LeapEventsService;
using System;
using System.Threading.Tasks;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public partial class CalcApiEventProcessor : ICalcApiEventProcessor, IEventProcessor
    {
        private readonly ILogger _logger;

        private LocalCalcServiceFactory _localCalcServiceFactory;

        public CalcApiEventProcessor(LocalCalcServiceFactory localCalcServiceFactory, ILeapEventSender leapEventSender)
        {
            _logger = LoggerFactory.Create<CalcApiEventProcessor>();
            _localCalcServiceFactory = localCalcServiceFactory;
            _leapEventSender = leapEventSender;
        }

        public async Task ProcessEventAsync(LeapEvent leapEvent, ILeapEventDocumentInfo documentInfo)
        {
            // Only EvaluatePaths is handled; any other action completes without doing anything.
            switch (leapEvent.Action)
            {
                case LeapEventAction.EvaluatePaths:
                    await EvaluatePathsAsync(leapEvent, documentInfo as ITalveRexumentInfo);
                    break;
            }
        }


        private async Task EvaluatePathsAsync(LeapEvent leapEvent, ITalveRexumentInfo talveRexumentInfo)
        {
            object result = null;

            try
            {
                // Going through JObject turns whatever object Data holds into
                // EvaluatePathsRequest, matched by the "paths" and "parameters" JSON names.
                var request = JObject.FromObject(leapEvent.Data).ToObject<EvaluatePathsRequest>();
                var ctx = talveRexumentInfo.GetSessionContext();
                // UseRenraRiaServices true selects the Design service; false selects Playback.
                result = await _localCalcServiceFactory.Resolve(talveRexumentInfo.UseRenraRiaServices ? Contracts.Enums.CommunicationServiceType.Design : Contracts.Enums.CommunicationServiceType.Playback).EvaluatePaths(talveRexumentInfo.Token, request.Paths, ctx, request.Parameters);
            }
            catch (Exception exc)
            {
                _logger.Error(exc);
                // The anonymous object goes out as the reply's Data in place of the result, in the
                // form {"error": message}.
                result = new { error = exc.Message };
            }

            SendEvaluatePathsResponseEvent(talveRexumentInfo.WordDocument, leapEvent, result);
        }

        public void SendEvaluatePathsResponseEvent(Document wordDocument, LeapEvent sourceleapEvent, object result)
        {
            // A fresh Guid identifies the reply, and CorrelationId carries the source event's Id
            // so the receiver can pair them.
            var ev = new LeapEvent()
            {
                Id = Guid.NewGuid().ToString(),
                CorrelationId = sourceleapEvent.Id,
                EventType = LeapEventType.WriteBack,
                Action = LeapEventAction.EvaluatePathsResponse,
                Data = result
            };

            _leapEventSender.Send(ev, wordDocument);
        }
    }
}
