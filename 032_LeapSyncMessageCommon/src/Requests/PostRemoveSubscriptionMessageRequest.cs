/*
 * Sends remove-subscription XML to every instance of the firm. The XML is the message body and
 * must not be blank.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostRemoveSubscriptionMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string RemoveSubscriptionXml { get; set; }

        protected override MessageType MessageType => MessageType.RemoveSubscription;

        /// <summary>
        /// With None, GetDiscardType returns before it parses the XML.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.None;

        protected override string ApiUrl => "api/v1/type/removesubscription";

        protected override string MessageXml => RemoveSubscriptionXml;

        public override void Validate()
        {
            base.Validate();

            if (string.IsNullOrWhiteSpace(RemoveSubscriptionXml))
                throw new BadDataException("RemoveSubscriptionXml must not be null or empty.");
        }
    }
}
