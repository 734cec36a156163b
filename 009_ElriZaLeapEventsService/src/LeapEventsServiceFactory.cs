/*
 * Creates one LeapEventsService per document after copying the caller's processors into the shared
 * event manager. The manager ignores types it already holds, so processors passed in later calls
 * only take effect for new types.
 */
using System.Collections.Generic;
using ElriZa.Content.Interop;

namespace ElriZa.LeapEventsService
{
    public partial class LeapEventsServiceFactory : ILeapEventsServiceFactory
    {
        private readonly IEventManager _eventManager;
        private readonly ILeapEventSender _leapEventSender;

        public LeapEventsServiceFactory(
            ICustomXmlPartService customXmlPartService,
            IEventManager eventManager,
            ILeapEventSender leapEventSender)
        {
            _customXmlPartService = customXmlPartService;
            _eventManager = eventManager;
            _leapEventSender = leapEventSender;
        }

        public LeapEventsService CreateLeapEventsService(
            ILeapEventDocumentInfo talveRexumentInfo,
            IDictionary<LeapEventType, IEventProcessor> eventProcessors,
            ILeapEventErrorHandler leapEventErrorHandler)
        {
            // Registration comes first, so processors are in place before the constructor attaches
            // the document handlers.
            AddEventProcessors(eventProcessors);

            return new LeapEventsService(_customXmlPartService, _eventManager, _leapEventSender, talveRexumentInfo, leapEventErrorHandler);
        }

        private void AddEventProcessors(IDictionary<LeapEventType, IEventProcessor> eventProcessors)
        {
            // A null dictionary throws here, before any service is created.
            foreach (var kvp in eventProcessors)
            {
                _eventManager.AddEventProcessor(kvp.Key, kvp.Value);
            }
        }
    }
}
