/*
 * Firm-wide special fees update request that only fixes the message type, the API path and a
 * discard rule keyed on message type alone.
 */
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostSpecialFeesMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        protected override MessageType MessageType => MessageType.SpecialFeesUpdate;
        protected override DiscardType DiscardType => DiscardType.MessageType;
        protected override string ApiUrl => "api/v1/type/specialfees";
    }
}
