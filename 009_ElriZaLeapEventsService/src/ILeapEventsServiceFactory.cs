/*
 * Builds a service for one document after adding the given processors to the event manager.
 */
using System.Collections.Generic;

namespace ElriZa.LeapEventsService
{
    public interface ILeapEventsServiceFactory
    {
        LeapEventsService CreateLeapEventsService(
            ILeapEventDocumentInfo talveRexumentInfo,
            IDictionary<LeapEventType, IEventProcessor> eventProcessors,
            ILeapEventErrorHandler leapEventErrorHandler);
    }
}
