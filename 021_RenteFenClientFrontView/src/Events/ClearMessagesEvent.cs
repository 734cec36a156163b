/*
 * Data-free event raised to make registered handlers drop their pending messages.
 */
namespace RenteFen.Client.FrontView.Events
{
    class ClearMessagesEvent : DomainEvent
    {
        public override string Description => "Clear all pending messages";
    }
}
