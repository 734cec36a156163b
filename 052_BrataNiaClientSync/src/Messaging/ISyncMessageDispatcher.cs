/*
 * Dispatches sequence-tagged messages, deletes a message by its Guid, and exposes a lock object
 * that callers can synchronise on.
 */
using System;

namespace BrataNia.Client.Sync.Messaging
{
    public interface ISyncMessageDispatcher
    {
        void Dispatch(MessageWithSequenceTag m);
        void DeleteMessage(Guid messageId);
        object SyncLock { get; }
    }
}
