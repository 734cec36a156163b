/*
 * Queue of read-side messages: Put wraps a message as a MessageWithSequenceTag and returns it, Get
 * hands one back, and failing entries can move to a separate dead-message queue that is counted
 * and cleared on its own.
 */
using Leap.SyncMessage.Common.Models.Read;

namespace BrataNia.Client.Sync.Messaging
{
    public interface ISyncMessageQueue
    {
        MessageWithSequenceTag Put(Message message);
        void MoveToDeadMessageQueue(MessageWithSequenceTag message);
        MessageWithSequenceTag Get();
        void Remove(MessageWithSequenceTag message);
        int DeadMessageCount();
        int Clear();
        int ClearDeadMessages();
        /// <summary>
        /// Gives callers an object to lock when they combine several calls, such as Get followed by
        /// Remove.
        /// </summary>
        object SyncRoot { get; }
    }
}
