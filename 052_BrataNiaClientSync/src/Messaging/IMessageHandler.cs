/*
 * Handler contract: callers check CanHandle with a message type, then pass a read-side Message to
 * Handle.
 */
using Leap.SyncMessage.Common.Models;

namespace BrataNia.Client.Sync.Messaging
{
    public interface IMessageHandler
    {
        bool CanHandle(MessageType messageType);
        void Handle(Leap.SyncMessage.Common.Models.Read.Message message);
    }
}
