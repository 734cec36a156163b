/*
 * Sends events into a Word document's custom XML and reacts when that XML changes. The send
 * methods build a LeapEvent with a fresh GUID id and pass it to the sender for the document held
 * in _talveRexumentInfo. In the other direction, the node-replace handler finds the changed
 * LeapEvent node, decodes its text and hands the event to EventManager. Both paths read
 * _talveRexumentInfo at call time.
 */
using System;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using ElriZa.Content.Interop;
using Newtonsoft.Json;
using ElriZa.Utilities.Extensions;
using System.Threading.Tasks;

namespace ElriZa.LeapEventsService
{
    public partial class LeapEventsService : ILeapEventsService
    {
        private ILeapEventDocumentInfo _talveRexumentInfo;
        private readonly IEventManager _eventManager;
        private readonly ILeapEventSender _leapEventSender;
        private readonly ILeapEventErrorHandler _leapEventErrorHandler;
        /// <summary>
        /// The clear methods scan this part, so it must be set before either of them runs.
        /// </summary>
        private CustomXMLPart _leapEventsCustomXmlPart;

        public LeapEventsService(
            ICustomXmlPartService customXmlPartService,
            IEventManager eventManager,
            ILeapEventSender leapEventSender,
            ILeapEventDocumentInfo talveRexumentInfo,
            ILeapEventErrorHandler leapEventErrorHandler)
        {
            _customXmlPartService = customXmlPartService;
            _talveRexumentInfo = talveRexumentInfo;
            _leapEventSender = leapEventSender;
            _eventManager = eventManager;
            _leapEventErrorHandler = leapEventErrorHandler;

            // Handlers attach to the document held at construction; UpdateTalveRexumentInfo later
            // does not move them to another document.
            AddEventHandlers(_talveRexumentInfo.WordDocument);
        }

        /// <summary>
        /// Takes effect for the next send and the next dispatch. An event already being processed
        /// keeps the info it was given.
        /// </summary>
        public void UpdateTalveRexumentInfo(ILeapEventDocumentInfo talveRexumentInfo)
        {
            _talveRexumentInfo = talveRexumentInfo;
        }

        /// <summary>
        /// Goes straight to the shared manager, so a type that any service has already registered
        /// keeps its first processor.
        /// </summary>
        public void AddEventProcessor(LeapEventType eventType, IEventProcessor eventProcessor)
        {
            _eventManager.AddEventProcessor(eventType, eventProcessor);
        }

        /// <summary>
        /// Nothing awaits this async void handler, so any failure, including one thrown by a
        /// processor, is routed to the error handler.
        /// </summary>
        private async void _leapEventsCustomXmlPart_NodeAfterReplace(CustomXMLNode OldNode, CustomXMLNode NewNode, bool InUndoRedo)
        {
            try
            {
                // Only replacements whose new node is the LeapEvents root are handled; all others
                // return at once.
                if (NewNode.BaseName != "LeapEvents") return;

                // Changes replayed by undo or redo never dispatch events.
                if (InUndoRedo) return;

                if (NewNode.Attributes.Count > 0)
                {
                    // Office collections are 1-based, so index 1 reads the root's first attribute,
                    // and its text is used as the event id.
                    var id = NewNode.Attributes[1].Text;

                    // When no LeapEvent has that id, the lookup returns null, the pattern test
                    // fails and nothing is processed.
                    if (GetLeapEventNode(id, NewNode) is CustomXMLNode node)
                    {
                        await ProcessNode(node);
                    }
                }
            }
            catch (Exception ex)
            {
                _leapEventErrorHandler.HandleError(ex);
            }
        }

        private CustomXMLNode GetLeapEventNode(string id, CustomXMLNode rootNode)
        {
            // For id "ab12" the query is //ns0:LeapEvent[@id='ab12'][1]. If several nodes share
            // the id, the first in document order is returned.
            return rootNode.SelectSingleNode($"//ns0:LeapEvent[@id='{id}'][1]");
        }

        private async System.Threading.Tasks.Task ProcessNode(CustomXMLNode NewNode)
        {
            // Text that is not valid Base64 JSON yields null, so such a node is dropped silently.
            var leapEvent = DeserializeLeapEvent(NewNode.Text);

            if (leapEvent != null)
            {
                // The bool result is not checked, so an event whose type has no processor is
                // simply ignored.
                await _eventManager.ProcessAsync(leapEvent, _talveRexumentInfo);
            }
        }

        /// <summary>
        /// Deletes LeapEvent nodes whose text is empty or whitespace and keeps those that still
        /// hold an encoded event.
        /// </summary>
        private void ClearEmptyLeapEvents()
        {
            var collection = _leapEventsCustomXmlPart.SelectNodes("//ns0:LeapEvent");
            foreach (CustomXMLNode node in collection)
            {
                if (string.IsNullOrWhiteSpace(node.Text))
                {
                    node.Delete();
                }
            }
        }

        private void ClearLeapEvents()
        {
            var collection = _leapEventsCustomXmlPart.SelectNodes("//ns0:LeapEvent");
            foreach (CustomXMLNode node in collection)
            {
                node.Delete();
            }
        }

        /// <summary>
        /// VSTO event, type 1 with action 11, whose Data serializes as {}.
        /// </summary>
        public void SendUpdateDocumentEvent(Document wordDocument)
        {
            var documentEvent = new LeapEvent
            {
                Id = Guid.NewGuid().ToString(),
                EventType = LeapEventType.VstoEvent,
                Action = LeapEventAction.Vsto_UpdateDocument,
                Data = new { }
            };

            _leapEventSender.Send(documentEvent, _talveRexumentInfo.WordDocument);
        }

        /// <summary>
        /// Same as the update event except for action 10.
        /// </summary>
        public void SendSaveDocumentEvent(Document wordDocument)
        {
            var documentEvent = new LeapEvent
            {
                Id = Guid.NewGuid().ToString(),
                EventType = LeapEventType.VstoEvent,
                Action = LeapEventAction.Vsto_SaveDocument,
                Data = new { }
            };

            _leapEventSender.Send(documentEvent, _talveRexumentInfo.WordDocument);
        }

        /// <summary>
        /// Builder request, type 3 with action 31; SendUpdateFieldsPartialEvent differs only in
        /// action 32.
        /// </summary>
        public void SendUpdateFieldsEvent(Document wordDocument)
        {
            var documentEvent = new LeapEvent
            {
                Id = Guid.NewGuid().ToString(),
                EventType = LeapEventType.DocumentBuilderRequest,
                Action = LeapEventAction.DocumentBuilder_UpdateFields,
                Data = new { }
            };

            _leapEventSender.Send(documentEvent, _talveRexumentInfo.WordDocument);
        }

        public void SendUpdateFieldsPartialEvent(Document wordDocument)
        {
            var documentEvent = new LeapEvent
            {
                Id = Guid.NewGuid().ToString(),
                EventType = LeapEventType.DocumentBuilderRequest,
                Action = LeapEventAction.DocumentBuilder_UpdateFieldsPartial,
                Data = new { }
            };

            _leapEventSender.Send(documentEvent, _talveRexumentInfo.WordDocument);
        }

        /// <summary>
        /// Calc request, type 5 with action 51. With default settings its Data serializes as
        /// {"DefinableName":["matter.fileNumber"]}.
        /// </summary>
        public void SendPathsEvent(Document wordDocument)
        {
            var pathsEvent = new LeapEvent()
            {
                Id = Guid.NewGuid().ToString(),
                EventType = LeapEventType.CalcApiRequest,
                Action = LeapEventAction.Calc_EvaluatePaths,
                Data = new { DefinableName = new[] { "matter.fileNumber" } }
            };

            _leapEventSender.Send(pathsEvent, _talveRexumentInfo.WordDocument);
        }

        /// <summary>
        /// Any decode or parse exception gives null. JSON that parses but lacks fields yields
        /// defaults; for example, EventType 0 matches no named type.
        /// </summary>
        private LeapEvent DeserializeLeapEvent(string eventString)
        {
            try
            {
                var decoded = eventString.Base64Decode();
                var leapEvent = JsonConvert.DeserializeObject<LeapEvent>(decoded);
                return leapEvent;
            }
            catch (Exception _)
            {
                return null;
            }
        }
    }
}
