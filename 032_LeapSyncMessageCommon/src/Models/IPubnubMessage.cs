using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Models
{
    /// <summary>
    /// A message that can be published as a PubNub payload.
    /// </summary>
    public interface IPubnubMessage
    {
        PubnubWriteMessage ToPubnubMessage();
    }
}
