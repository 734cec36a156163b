/*
 * Exposes the Word document that events are sent to and read from.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.LeapEventsService
{
    public interface ILeapEventDocumentInfo
    {
        Document WordDocument { get; }
    }
}
