/*
 * Base event type exposing a description, plus the handler contract: CanHandle filters events and
 * Handle acts on them.
 */
namespace RenteFen.Client.FrontView.Events
{
    public abstract class DomainEvent
    {
        public abstract string Description { get; }
    }

    interface IDomainEventHandler
    {
        bool CanHandle<T>(T @event) where T : DomainEvent;
        void Handle<T>(T @event) where T : DomainEvent;
    }
}
