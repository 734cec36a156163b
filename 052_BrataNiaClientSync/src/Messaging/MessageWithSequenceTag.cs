/*
 * Pairs a message with the sequence tag that names its queue file.
 */
using Leap.SyncMessage.Common.Models.Read;

namespace BrataNia.Client.Sync.Messaging
{
    public class MessageWithSequenceTag
    {
        public Message Message { get; set; }

        public object SequenceTag { get; set; }
    }
}
