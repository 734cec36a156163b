/*
 * Service-status events: the failure event carries a description chosen by whoever raises it, and
 * the started event has fixed text.
 */
namespace RenteFen.Client.FrontView.Events
{
    class LeapSyncServiceFailedToStartEvent : DomainEvent
    {
        private readonly string _description;

        public LeapSyncServiceFailedToStartEvent() : this( null ) 
        {
        }

        public LeapSyncServiceFailedToStartEvent(string description)
        {
            // Null becomes an empty string, so Description never returns null.
            _description = description ?? string.Empty;
        }

        public override string Description => _description;
    }

    class LeapSyncServiceStartedEvent : DomainEvent
    {
        public override string Description => $"LEAP service started.";
    }
}
