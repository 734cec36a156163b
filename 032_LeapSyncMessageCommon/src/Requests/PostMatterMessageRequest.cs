using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/matter
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostMatterMessageRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        protected override MessageType MessageType => MessageType.UpdateMatter;

        /// <summary>
        /// Keeps only the newest matter message for each matter.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/matter";

        /// <summary>
        /// Record id is the base class's MatterId, the same id that picks the subscribed instances.
        /// </summary>
        public override Message ToMessage()
        {
            var message = base.ToMessage();

            message.RecordId = MatterId;

            return message;
        }
    }
}
