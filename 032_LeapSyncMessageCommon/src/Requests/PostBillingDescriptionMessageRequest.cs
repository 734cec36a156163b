/*
 * Firm-wide BillingDescription request with its own endpoint. It declares no payload or fields of
 * its own.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/billingdescription
    public class PostBillingDescriptionMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        /// <summary>
        /// Nothing beyond the base properties is sent, so there is no Validate override here.
        /// </summary>
        protected override MessageType MessageType => MessageType.BillingDescription;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/billingdescription";
    }
}
