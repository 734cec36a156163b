/*
 * Registers one processor per event type and dispatches events, reporting whether a processor was
 * found.
 */
using System.Threading.Tasks;

namespace ElriZa.LeapEventsService
{
    public interface IEventManager
    {
        void AddEventProcessor(LeapEventType eventType, IEventProcessor eventProcessor);

        Task<bool> ProcessAsync(LeapEvent leapEvent, ILeapEventDocumentInfo talveRexumentInfo);
    }
}
