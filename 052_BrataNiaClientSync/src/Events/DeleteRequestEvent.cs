/*
 * Domain event whose only payload is a request identifier, fixed by the constructor.
 */
using System;

namespace BrataNia.Client.Sync.Events
{
    internal class DeleteRequestEvent : IDomainEvent
    {
        public DeleteRequestEvent(Guid requestId)
        {
            RequestId = requestId;
        }


        public Guid RequestId { get; private set; }
    }
}
