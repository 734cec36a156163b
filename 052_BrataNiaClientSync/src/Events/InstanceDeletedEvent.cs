/*
 * Domain event carrying the identifier of an instance, set once in the constructor.
 */
namespace BrataNia.Client.Sync.Events
{
    using System;

    internal class InstanceDeletedEvent : IDomainEvent
    {
        public Guid InstanceId { get; }

        public InstanceDeletedEvent(Guid instanceId)
        {
            this.InstanceId = instanceId;
        }
    }
}
