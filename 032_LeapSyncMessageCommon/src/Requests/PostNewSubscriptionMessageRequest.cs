/*
 * Sends new-subscription XML to every instance of the firm. The XML is the message body and must
 * not be blank.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostNewSubscriptionMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string NewSubscriptionXml { get; set; }

        protected override MessageType MessageType => MessageType.NewSubscription;

        /// <summary>
        /// With None, GetDiscardType returns before it parses the XML.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.None;

        protected override string ApiUrl => "api/v1/type/newsubscription";

        protected override string MessageXml => NewSubscriptionXml;

        public override void Validate()
        {
            base.Validate();

            if (string.IsNullOrWhiteSpace(NewSubscriptionXml))
                throw new BadDataException("NewSubscriptionXml must not be null or empty.");
        }
    }
}
