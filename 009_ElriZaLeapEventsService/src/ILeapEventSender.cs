/*
 * Writes one event into the given Word document's custom XML.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace ElriZa.LeapEventsService
{
    public interface ILeapEventSender
    {
        void Send(LeapEvent leapEvent, Document wordDocument);
    }
}
