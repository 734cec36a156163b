/*
 * Produces a read-side Message, either from a message file or from text that has already been
 * serialized.
 */
namespace BrataNia.Client.Sync.Messaging
{
    public interface IMessageSerializer
    {
        Leap.SyncMessage.Common.Models.Read.Message Deserialize(string messageFile);
        Leap.SyncMessage.Common.Models.Read.Message DeserializeFromString(string serialized);
    }
}
