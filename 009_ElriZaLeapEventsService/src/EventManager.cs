/*
 * Routes a decoded LeapEvent to the single processor registered for its EventType, using a table
 * that callers fill before events arrive.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.LeapEventsService
{
    public class EventManager : IEventManager
    {
        private Dictionary<LeapEventType, IEventProcessor> _dictEventProcessor = new Dictionary<LeapEventType, IEventProcessor>();

        public EventManager()
        {
        }

        public void AddEventProcessor(LeapEventType eventType, IEventProcessor eventProcessor)
        {
            // A later registration for a type already present is ignored, so the first processor
            // wins.
            if (!_dictEventProcessor.ContainsKey(eventType))
            {
                _dictEventProcessor.Add(eventType, eventProcessor);
            }
        }

        public async Task<bool> ProcessAsync(LeapEvent leapEvent, ILeapEventDocumentInfo talveRexumentInfo)
        {
            // The result stays false when no processor is registered for the type. Exceptions
            // thrown by the processor pass on to the caller.
            bool processed = false;

            if (_dictEventProcessor.TryGetValue(leapEvent.EventType, out var eventProcessor))
            {
                await eventProcessor.ProcessEventAsync(leapEvent, talveRexumentInfo);

                processed = true;
            }

            return processed;
        }
    }
}
