/*
 * Firm-wide suburb list update request with a discard rule keyed on type alone. Unlike the special
 * fees request, it overrides Notify to false.
 */
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostSuburbListMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        protected override MessageType MessageType => MessageType.UpdateSuburbList;
        protected override DiscardType DiscardType => DiscardType.MessageType;
        protected override string ApiUrl => "api/v1/type/suburblist";
        protected override bool Notify => false;
    }
}
