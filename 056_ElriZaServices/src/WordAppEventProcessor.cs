/*
 * Handles Leap events for an open Word document and sends replies back through the event sender.
 * ProcessEventAsync switches on the event action. Mode and token queries get a reply event tied to
 * the request id, and File_Open selects a matching content control. Create and save requests go to
 * the request service or to the document's automation handler. Template data reset is a request
 * and reply pair: SendResetTemplateDataEvent sends the request and starts a one-shot timer, and
 * the waiting flag decides whether the completed reply or the timer raises its outcome event.
 */
using ElriZa.Content.Interop;
using ElriZa.Content.Repository;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Core;
using ElriZa.LeapEventsService;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Timer = System.Timers.Timer;

namespace ElriZa.Services
{
    public partial class WordAppEventProcessor : IWordAppEventProcessor, IEventProcessor
    {
        private ICustomXmlService _customXmlService;
        private IContentControlSearchService _contentControlSearchService;

        private ILeapRequestService _leapRequestService;
        public WordAppEventProcessor(ILeapEventSender leapEventSender, ICustomXmlService customXmlService, IContentControlSearchService contentControlSearchService, ILeapRequestService leapRequestService)
        {
            _leapEventSender = leapEventSender;
            _customXmlService = customXmlService;
            _contentControlSearchService = contentControlSearchService;
            _leapRequestService = leapRequestService;
        }

        #region timer to reset template
        /// <summary>
        /// Raised when the reset reply arrives while a reset is still awaited; a reply that comes
        /// after the timeout raises nothing.
        /// </summary>
        public event EventHandler TemplateDataResetCompleted;

        /// <summary>
        /// Raised from the timer's Elapsed callback, which runs on a thread-pool thread, when no
        /// reset reply came within the interval.
        /// </summary>
        public event EventHandler TemplateDataResetTimedOut;

        /// <summary>
        /// One-shot timer, created on the first reset request and reused for later ones.
        /// </summary>
        private Timer _TemplateDataResetTimer;

        /// <summary>
        /// True from sending a reset request until its reply or the timeout, whichever comes first;
        /// it decides which outcome event is raised.
        /// </summary>
        private bool _isWaitingForTemplateReset;

        private void InitTemplateDataResetTimer()
        {
            // Created only once, so repeated reset requests don't subscribe Elapsed again and
            // raise the timeout event more than once.
            if (_TemplateDataResetTimer == null)
            {
                _TemplateDataResetTimer = new Timer();
                _TemplateDataResetTimer.Elapsed += TemplateDataResetTimer_Elapsed;
                // With AutoReset false the timer fires at most once per Start, and Interval is in
                // milliseconds, so the wait is 10 seconds.
                _TemplateDataResetTimer.AutoReset = false;
                _TemplateDataResetTimer.Interval = 10000d;
            }
        }
        #endregion

        public async Task ProcessEventAsync(LeapEvent leapEvent, ILeapEventDocumentInfo documentInfo)
        {
            switch (leapEvent.Action)
            {
                //offline mode
                case LeapEventAction.GetMode:
                    var talveRexumentInfo = documentInfo as TalveRexumentInfo;
                    await GetModeAsync(leapEvent, talveRexumentInfo);
                    break;

                //passes the document content to the wordAddIn so the word plugin can get it
                case LeapEventAction.GetToken:
                    talveRexumentInfo = documentInfo as TalveRexumentInfo;
                    GetToken(leapEvent, talveRexumentInfo);
                    break;

                //reply to pingreset
                case LeapEventAction.TemplateDataResetCompleted:
                    // A completed reply that arrives when no reset is pending is ignored, for
                    // example after the 10-second timeout has already cleared the flag.
                    if (_isWaitingForTemplateReset)
                    {
                        _TemplateDataResetTimer.Stop();
                        _isWaitingForTemplateReset = false;
                        TemplateDataResetCompleted.Invoke(this, EventArgs.Empty);
                    }
                    break;

                case LeapEventAction.File_Open:
                    if (leapEvent.Data is null)
                        break;
                    var value = leapEvent.Data.ToString(); ;
                    var document = (ITalveRexumentInfo)documentInfo;
                    // The protection type is read before any unprotect, so the finally block can
                    // tell whether to restore protection and with which type.
                    var protectionType = document.WordDocument.ProtectionType;

                    try
                    {
                        if (document.LeapLockedDocument && protectionType == WdProtectionType.wdAllowOnlyFormFields)
                        {
                            // Form-field protection is lifted so the content control can be
                            // selected; the finally block puts it back even if the search or the
                            // selection throws.
                            document.WordDocument.Unprotect(document.LEAPProtectPassword);
                        }

                        // Only the first match is selected; with no match the selection is left as
                        // it is.
                        var searchResult = _contentControlSearchService.Search(document, value, true);
                        if (searchResult.Count > 0)
                        {
                            ContentControlUtils.SelectContentControl(document.WordDocument, searchResult.First().Field);
                        }
                    }
                    finally
                    {
                        if (document.LeapLockedDocument && protectionType == WdProtectionType.wdAllowOnlyFormFields)
                        {
                            // NoReset true re-protects the document without clearing the form
                            // field contents.
                            document.WordDocument.Protect(
                                protectionType, true, document.LEAPProtectPassword, Type.Missing, Type.Missing);
                        }
                    }
                    
                    break;

                case LeapEventAction.CreateFromWord_Request:
                    // Data is round-tripped through JObject to turn whatever object the event
                    // carries into the typed request.
                    var request = JObject.FromObject(leapEvent.Data).ToObject<CreateDocumentRequest>();
                    var talveRex = documentInfo as TalveRexumentInfo;
                    // The current process id and the document's matter id go along with the parsed
                    // request.
                    _leapRequestService.CreateDocument(Process.GetCurrentProcess().Id, talveRex.MatterId, request);

                    // CloseExisting is nullable; an omitted flag is treated as false.
                    if (request.CloseExisting == true)
                    {
                        talveRex.AutomationActionHandler(AutomationActions.SaveASAndClose);
                    }
                    break ;

                case LeapEventAction.SP_Save:
                    if (leapEvent.Data is null)
                        break;

                    var saveRequest = JObject.FromObject(leapEvent.Data).ToObject<WordAppSaveDocumentRequest>();
                    var talveRexument = documentInfo as ITalveRexumentInfo;
                    // The version id is set on the document info before the custom XML update and
                    // the save-to-matter action run.
                    talveRexument.DocumentVersionId = saveRequest.DocumentVersionId;
                    var wordDocumentDataStore = new WordDocumentDataStore(talveRexument.WordDocument);
                    _customXmlService.UpdateTalveRexumentData(talveRexument, wordDocumentDataStore, true);
                    talveRexument.AutomationActionHandler(AutomationActions.SaveToMatter);
                    break;
            }

        }

        /// <summary>
        /// The mode is fixed to Offline. The reply carries status ok with the mode, or status error
        /// with the exception message, and it is sent in both cases.
        /// </summary>
        private async Task GetModeAsync(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            object result = null;
            try
            {
                // Online mode is not supported any more: a web document opened in Word has to be rendered with JS.
                string mode = await Task.FromResult("Offline");
                result = new { status = "ok", data = mode };
            }
            catch (Exception e)
            {
                result = new { status = "error", data = e.Message };
            }
            SendGetModeResponseEvent(talveRexumentInfo.WordDocument, leapEvent, result);
        }

        /// <summary>
        /// Refreshes the document's custom XML data from the Word document. It then replies with
        /// status ok, or with status error and the message if the update throws, and the reply is
        /// sent either way.
        /// </summary>
        private void GetToken(LeapEvent leapEvent, TalveRexumentInfo talveRexumentInfo)
        {
            object result = null;
            try
            {
                var wordDocumentDataStore = new WordDocumentDataStore(talveRexumentInfo.WordDocument);
                _customXmlService.UpdateTalveRexumentData(talveRexumentInfo, wordDocumentDataStore, true);
                result = new { status = "ok" };
            }
            catch (Exception e)
            {
                result = new { status = "error", data = e.Message };
            }
            SendGetTokenResponseEvent(talveRexumentInfo.WordDocument, leapEvent, result);
        }

        /// <summary>
        /// CorrelationId is set to the incoming event's Id, which ties the reply to its request,
        /// and each reply gets a fresh Id of its own.
        /// </summary>
        public void SendGetModeResponseEvent(Document wordDocument, LeapEvent sourceleapEvent, object result)
        {
            var leapEvent = new LeapEvent()
            {
                Id = Guid.NewGuid().ToString(),
                CorrelationId = sourceleapEvent.Id,
                EventType = LeapEventType.DocumentLoaded,
                Action = LeapEventAction.GetMode_Response,
                Data = result
            };

            _leapEventSender.Send(leapEvent, wordDocument);
        }

        /// <summary>
        /// Same shape as the mode reply; only the action differs.
        /// </summary>
        public void SendGetTokenResponseEvent(Document wordDocument, LeapEvent sourceleapEvent, object result)
        {
            var leapEvent = new LeapEvent()
            {
                Id = Guid.NewGuid().ToString(),
                CorrelationId = sourceleapEvent.Id,
                EventType = LeapEventType.DocumentLoaded,
                Action = LeapEventAction.GetToken_Response,
                Data = result
            };

            _leapEventSender.Send(leapEvent, wordDocument);
        }

        /// <summary>
        /// Unlike the replies, this event has no CorrelationId, so completion is matched only
        /// through the waiting flag. A second call while a reset is pending shares the same timer
        /// and flag.
        /// </summary>
        public void SendResetTemplateDataEvent(Document wordDocument)
        {
            var leapEvent = new LeapEvent()
            {
                Id = Guid.NewGuid().ToString(),
                EventType = LeapEventType.DocumentSaved,
                Action = LeapEventAction.TemplateDataReset,
                Data = new { },
            };

            // The timer must exist before Start below; creating it here keeps it absent until a
            // reset is first requested.
            InitTemplateDataResetTimer();
            _leapEventSender.Send(leapEvent, wordDocument);

            //because we are waiting on a response, start a timer to check if it takes too long
            _TemplateDataResetTimer.Start();
            _isWaitingForTemplateReset = true;
        }

        private void TemplateDataResetTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Clearing the flag means a late completed reply is dropped by ProcessEventAsync.
            _isWaitingForTemplateReset = false;
            TemplateDataResetTimedOut.Invoke(this, EventArgs.Empty);
        }

    }
}
