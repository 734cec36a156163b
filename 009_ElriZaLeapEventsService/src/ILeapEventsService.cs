/*
 * Per-document service: sends update and save events, registers processors, and swaps the document
 * info used by later events.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.LeapEventsService
{
    public interface ILeapEventsService
    {
        void SendUpdateDocumentEvent(Document wordDocument);

        void AddEventProcessor(LeapEventType eventType, IEventProcessor eventProcessor);

        void SendSaveDocumentEvent(Document wordDocument);

        void UpdateTalveRexumentInfo(ILeapEventDocumentInfo talveRexumentInfo);
    }
}
