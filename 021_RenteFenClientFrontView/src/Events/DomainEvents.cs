/*
 * Static publish-subscribe hub. Handlers register into one process-wide list, and RaiseEvent
 * offers each event to every handler in registration order; with no handlers registered, raising
 * does nothing.
 */
using System.Collections.Generic;

namespace RenteFen.Client.FrontView.Events
{
    class DomainEvents
    {
        private static readonly List<IDomainEventHandler> Handlers = new List<IDomainEventHandler>();

        public static void RaiseEvent<T>(T @event) where T : DomainEvent
        {
            foreach ( var handler in Handlers )
            {
                if ( handler.CanHandle( @event ))
                {
                    handler.Handle( @event );
                }
            }
        }

        public static void RegisterHandler( IDomainEventHandler handler )
        {
            // Duplicates are not filtered, so a handler registered twice handles each event twice.
            Handlers.Add( handler );
        }
    }
}
