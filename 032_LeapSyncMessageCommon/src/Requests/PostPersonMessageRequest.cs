/*
 * Person update sent to instances subscribed to PersonId, which is also the RecordId. It has no
 * XML, so GetDiscardType always returns RecordIdAndMessageType.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostPersonMessageRequest : PostMessageToInstancesSubscribedToThePersonRequest
    {
        protected override MessageType MessageType => MessageType.UpdatePerson;

        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/person";

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.RecordId = PersonId;
            return message;
        }
    }
}
