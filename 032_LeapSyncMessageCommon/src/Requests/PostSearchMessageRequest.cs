/*
 * Request to post a search message to the instances subscribed to a matter. The overrides fix the
 * message type, the discard rule on record id and type, and the API path.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostSearchMessageRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        public Guid SearchId { get; set; }

        protected override MessageType MessageType => MessageType.Search;
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;
        protected override string ApiUrl => "api/v1/type/search";

        public override Message ToMessage()
        {
            // The base builds the message first, then the search id becomes RecordId and MatterId
            // becomes the parent record.
            var message = base.ToMessage();
            message.RecordId = SearchId;
            message.ParentRecordId = MatterId;

            return message;
        }

        public override void Validate()
        {
            // The base checks run first, so a request failing both reports the base error before
            // the SearchId check.
            base.Validate();

            if (SearchId == Guid.Empty)
            {
                throw new BadDataException("SearchId must not be empty.");
            }
        }
    }
}
