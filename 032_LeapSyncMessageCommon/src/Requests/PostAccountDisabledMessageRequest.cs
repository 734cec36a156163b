using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/accountdisabled/user
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostAccountDisabledMessageRequest : PostMessageToUserInstancesRequest
    {
        protected override MessageType MessageType => MessageType.AccountDisabled;

        /// <summary>
        /// Discards older account-disabled messages only for the same instance, so each instance
        /// keeps its own latest one.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.InstanceIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/accountdisabled/user";
    }
}
