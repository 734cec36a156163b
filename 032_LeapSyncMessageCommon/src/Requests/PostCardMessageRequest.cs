using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/card
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostCardMessageRequest : PostMessageToInstancesSubscribedToTheCardRequest
    {
        protected override MessageType MessageType => MessageType.UpdateCard;

        /// <summary>
        /// Keeps only the newest card message for each card.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/card";

        /// <summary>
        /// The record id comes from the base class's CardId, which also picks the subscribed
        /// instances.
        /// </summary>
        public override Message ToMessage()
        {
            var message = base.ToMessage();

            message.RecordId = CardId;

            return message;
        }
    }
}
