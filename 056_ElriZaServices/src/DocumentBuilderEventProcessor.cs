/*
 * Turns incoming Leap events about a document into calls on the custom XML service, a MediatR
 * request or the matter write-back service, and answers each handled event with a response event.
 * ProcessEventAsync picks a handler by action. Each handler builds a DocumentBuilderRequestResult
 * and runs its call inside try/catch, so any failure becomes status "error" with the exception
 * message. It then calls SendResponseEvent with a fixed reply action. The reply goes to the same
 * Word document the request came from and carries the request's id as its correlation id, so the
 * sender can match answers to requests.
 */
using ElriZa.LeapEventsService;
using ElriZa.Services.Communication;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.WriteBack.DTOs;
using MediatR;
using Document = Microsoft.Office.Interop.Word.Document;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    /// <summary>
    /// Envelope sent back as the response event's Data; its JSON keys are lowercase "result",
    /// "error" and "status". A new instance reports "ok" with null result and error until a handler
    /// fills Result or calls SetError.
    /// </summary>
    public class DocumentBuilderRequestResult<T>
    {
        [JsonProperty("result")]
        public T Result { get; set; }
        [JsonProperty("error")]
        public object Error { get; set; }
        [JsonProperty("status")]
        public string Status { get; set; } = "ok";
        /// <summary>
        /// Keeps only the exception's message, not its type or stack, and leaves Result untouched;
        /// in every handler here that means Result stays null on failure, since it is assigned only
        /// after the awaited call returns.
        /// </summary>
        public void SetError(Exception ex)
        {
            this.Status = "error";
            this.Error = ex.Message;
        }
    }
    /// <summary>
    /// Shape of the event data for a delete: only ObjectId is read, while the matter id comes from
    /// the document info instead.
    /// </summary>
    public class DeleteDefinableTableRequest
    {
        public string ObjectId { get; set; }
    }
    public partial class DocumentBuilderEventProcessor : IDocumentBuilderEventProcessor
    {
        private readonly IDocumentBuilderService _documentBuilderService;
        private readonly ICustomXmlService _customXmlService;
        private readonly IMatterWriteBackService _matterWriteBackService;
        private readonly IMediator _mediator;
        private readonly ILogger _logger;
        /// <summary>
        /// The logger is created here rather than injected. No argument is checked for null, so a
        /// missing service used inside a handler's try block shows up as an error response rather
        /// than at construction.
        /// </summary>
        public DocumentBuilderEventProcessor(IDocumentBuilderService documentBuilderService, ICustomXmlService customXmlService, IMatterWriteBackService matterWriteBackService, ILeapEventSender leapEventSender, IMediator mediator)
        {
            _logger = LoggerFactory.Create<DocumentBuilderEventProcessor>();
            _documentBuilderService = documentBuilderService;
            _customXmlService = customXmlService;
            _matterWriteBackService = matterWriteBackService;
            _leapEventSender = leapEventSender;
            _mediator = mediator;
        }
        /// <summary>
        /// The cast yields null for any other ILeapEventDocumentInfo type, and the handlers then
        /// fail on talveRexumentInfo outside their try blocks. An action not listed below is ignored
        /// and gets no response.
        /// </summary>
        public async Task ProcessEventAsync(LeapEvent leapEvent, ILeapEventDocumentInfo documentInfo)
        {
            var currentDocument = documentInfo as TalveRexumentInfo;
            switch (leapEvent.Action)
            {
                case LeapEventAction.SaveCustomXmlFields:
                    await UpdateFields(leapEvent, currentDocument);
                    break;
                case LeapEventAction.UpdateCustomXmlFieldsPartial:
                    await UpdateFieldsPartial(leapEvent, currentDocument);
                    break;
                case LeapEventAction.ExecuteSetValue:
                    await SetValueAsync(leapEvent, currentDocument);
                    break;
                case LeapEventAction.ExecuteNewDefinableTable:
                    await NewDefinableTableAsync(leapEvent, currentDocument);
                    break;
                case LeapEventAction.ExecuteUpdateDefinableTable:
                    await UpdateDefinableTableAsync(leapEvent, currentDocument);
                    break;
                case LeapEventAction.ExecuteUpdateDefinableTableBatch:
                    await UpdateDefinableTableBatchAsync(leapEvent, currentDocument);
                    break;
                case LeapEventAction.ExecuteDeleteDefinableTable:
                    await DeleteDefinableTableAsync(leapEvent, currentDocument);
                    break;
            }
        }
        /// <summary>
        /// Each response gets a fresh GUID as its own id and the request's id as CorrelationId; the
        /// action argument names the reply (for example ExecutedSetValue for ExecuteSetValue), not
        /// the request's action.
        /// </summary>
        public void SendResponseEvent<T>(Document wordDocument, LeapEvent sourceleapEvent, LeapEventAction action, DocumentBuilderRequestResult<T> result)
        {
            var responseEvent = new LeapEvent()
            {
                Id = Guid.NewGuid().ToString(),
                CorrelationId = sourceleapEvent.Id,
                EventType = LeapEventType.Response,
                Action = action,
                Data = result
            };
            // Send the event
            _leapEventSender.Send(responseEvent, wordDocument);
        }
        /// <summary>
        /// Returns null, not an empty list, when Data is null, has no "changedFields" key or holds
        /// an empty array; e.g. {"changedFields":[]} gives null while {"changedFields":["A","B"]}
        /// gives a two-item list. A non-array value there makes the cast throw, which the calling
        /// handlers catch and report.
        /// </summary>
        private List<string> GetChangeFieldsFromLeapEvent(LeapEvent leapEvent)
        {
            List<string> changedFields = null;
            if (leapEvent.Data != null)
            {
                var leapEventData = JObject.FromObject(leapEvent.Data);
                if (leapEventData["changedFields"] != null)
                {
                    var jsonChangedFields = (JArray)leapEventData["changedFields"];
                    if (jsonChangedFields.Count > 0)
                    {
                        changedFields = jsonChangedFields.ToObject<List<string>>();
                    }
                }
            }
            return changedFields;
        }
        private async Task UpdateFields(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<string>();
            try
            {
                List<string> changedFields = this.GetChangeFieldsFromLeapEvent(leapEvent);
                _logger.Debug("Changed fields: " + JsonConvert.SerializeObject(changedFields));
                // The full save is delegated through MediatR with the changed-field list, which
                // may be null; the document info is not passed, and the reply action is
                // UpdateCustomXmlFields although the request was SaveCustomXmlFields.
                await this._mediator.Send(new UpdateFieldsRequest(changedFields));
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.UpdateCustomXmlFields, result);
        }
        private async Task UpdateFieldsPartial(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<string>();
            try
            {
                List<string> changedFields = this.GetChangeFieldsFromLeapEvent(leapEvent);
                _logger.Debug("Changed fields: " + JsonConvert.SerializeObject(changedFields));
                // Unlike the full save, the partial update goes straight to the custom XML service
                // and passes the document info along.
                await this._customXmlService.UpdateFieldsPartial(talveRexumentInfo, changedFields);
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.CustomXmlFieldsUpdated, result);
        }
        private async Task SetValueAsync(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<string>();
            try
            {
                // Round-tripping Data through JObject converts whatever object the event carries
                // into the typed request; a null or non-object Data throws here and becomes an
                // error response.
                var request = JObject.FromObject(leapEvent.Data).ToObject<UpdateMatterValueRequest>();
                // Token and SessionId from the document info go with the write-back; the response
                // carries no Result, only the status.
                await _matterWriteBackService.SetValue(talveRexumentInfo.Token, talveRexumentInfo.SessionId, request);
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.ExecutedSetValue, result);
        }
        private async Task NewDefinableTableAsync(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<JObject>();
            try
            {
                var request = JObject.FromObject(leapEvent.Data).ToObject<NewDefinableTableRequest>();
                // Only this handler fills Result, with the JObject returned by NewDefinableTable.
                result.Result = await _matterWriteBackService.NewDefinableTable(talveRexumentInfo.Token, talveRexumentInfo.SessionId, request);
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.ExecutedNewDefinableTable, result);
        }
        private async Task UpdateDefinableTableAsync(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<JObject>();
            try
            {
                var request = JObject.FromObject(leapEvent.Data).ToObject<UpdateDefinableTableRequest>();
                // Result is typed as JObject but left null; success is signalled only by Status
                // "ok".
                await _matterWriteBackService.UpdateDefinableTable(talveRexumentInfo.Token, talveRexumentInfo.SessionId, request);
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.ExecutedUpdateDefinableTable, result);
        }
        private async Task UpdateDefinableTableBatchAsync(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<JObject>();
            try
            {
                var request = JObject.FromObject(leapEvent.Data).ToObject<UpdateDefinableTableBatchRequest>();
                // The batch request is passed through whole, so any exception from the call yields
                // one error response for the entire request.
                await _matterWriteBackService.UpdateDefinableTableBatch(talveRexumentInfo.Token, talveRexumentInfo.SessionId, request);
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.ExecutedUpdateDefinableTableBatch, result);
        }
        private async Task DeleteDefinableTableAsync(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            var result = new DocumentBuilderRequestResult<JObject>();
            try
            {
                var request = JObject.FromObject(leapEvent.Data).ToObject<DeleteDefinableTableRequest>();
                // MatterId comes from the open document rather than the event data; a missing
                // ObjectId in the data is passed on as null.
                await _matterWriteBackService.DeleteDefinableTable(talveRexumentInfo.Token, talveRexumentInfo.SessionId, talveRexumentInfo.MatterId, request.ObjectId);
            }
            catch (Exception ex)
            {
                result.SetError(ex);
            }
            this.SendResponseEvent(talveRexumentInfo.WordDocument, leapEvent, LeapEventAction.ExecutedDeleteDefinableTable, result);
        }
    }
}
