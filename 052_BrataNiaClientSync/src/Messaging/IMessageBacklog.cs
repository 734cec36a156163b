/*
 * Backlog contract for messages whose handling fails; the attribute steers callers to
 * PersistentSyncMessageQueue.
 */
using System;
using System.Collections.Generic;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// Obsolete with a message only, so existing uses still compile, with a warning.
    /// </summary>
    [Obsolete("use PersistentSyncMessageQueue instead")]
    public interface IMessageBacklog
    {
        void BacklogIfActionFailed(Message message, Action<Message> handleAction);
        IEnumerable<Message> GetMessages();
        void RemoveMessage(Message message);
    }
}
