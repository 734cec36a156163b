/*
 * Handles one dispatched event, given the document info current at dispatch time.
 */
using System.Threading.Tasks;
using Microsoft.Office.Core;

namespace ElriZa.LeapEventsService
{
    public interface IEventProcessor
    {
        Task ProcessEventAsync(
            LeapEvent leapEvent,
            ILeapEventDocumentInfo talveRexumentInfo);
    }
}
