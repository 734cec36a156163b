using ElriZa.LeapEventsService;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    /// <summary>
    /// Handles calc events (EvaluatePaths) written into a document's LeapEvents part.
    /// </summary>
    public interface ICalcApiEventProcessor : IEventProcessor
    {
        void SendEvaluatePathsResponseEvent(Document wordDocument, LeapEvent sourceleapEvent, object result);
    }

    /// <summary>
    /// Handles document-builder events (custom XML, write-back, definable tables).
    /// </summary>
    public interface IDocumentBuilderEventProcessor : IEventProcessor
    {
        void SendResponseEvent<T>(Document wordDocument, LeapEvent sourceleapEvent, LeapEventAction action, DocumentBuilderRequestResult<T> result);
    }
}
