using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/accountdisabled/firm
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostAccountDisabledMessageToAllUsersRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        /// <summary>
        /// Both account-disabled requests share this message type, and only the discard rule and
        /// the endpoint tell the firm-wide form from the per-user one.
        /// </summary>
        protected override MessageType MessageType => MessageType.AccountDisabled;

        /// <summary>
        /// Discarding by message type alone means a newer account-disabled message replaces any
        /// older one for the firm.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/accountdisabled/firm";
    }
}
