using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/mattertospecificinstance
    //Similar to PostMatterMessageRequest with the addition of being able to 
    //send a message to a specific list of instances rather than all instances subscribed to the matter
    public class PostMatterMessageToInstanceRequest : PostMessageToInstanceRequest
    {
        public Guid MatterId { get; set; }

        protected override MessageType MessageType => MessageType.UpdateMatter;

        /// <summary>
        /// No discard, so each targeted message is delivered even if an older one exists for the
        /// matter.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.None;

        protected override string ApiUrl => "api/v1/type/mattertospecificinstance";

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            message.RecordId = MatterId;

            return message;
        }

        /// <summary>
        /// An empty matter id is rejected after the base checks.
        /// </summary>
        public override void Validate()
        {
            base.Validate();

            if (MatterId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(MatterId)} must not be empty.");
            }
        }
    }
}
