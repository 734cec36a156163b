/*
 * Handler contract with generic check and handle methods for any DomainEvent subtype.
 */
namespace RenteFen.Client.FrontView.Events
{
    interface IDomainEventHandler
    {
        bool CanHandle<T>(T @event) where T : DomainEvent;
        void Handle<T>(T @event) where T : DomainEvent;
    }
}
