/*
 * Parameterless domain event whose only content is a constant description of a stopped sync
 * service.
 */
namespace RenteFen.Client.FrontView.Events
{
    class LeapSyncServiceStoppedEvent : DomainEvent
    {
        public LeapSyncServiceStoppedEvent() : base()
        {
            
        }

        override public string Description { get { return "Sync service stopped"; } }
    }
}
