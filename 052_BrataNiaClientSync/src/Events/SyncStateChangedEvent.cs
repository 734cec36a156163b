/*
 * Domain event announcing a sync state change, carrying the new state as given.
 */
using BrataNia.Client.Sync.State;

namespace BrataNia.Client.Sync.Events
{
    internal class SyncStateChangedEvent : IDomainEvent
    {
        public SyncStateChangedEvent(SyncState newState)
        {
            NewState = newState;
        }

        public SyncState NewState { get; private set; }
    }
}
