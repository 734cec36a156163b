/*
 * Instance-delete message sent to the instance being deleted. InstanceId is both the only receiver
 * and the RecordId.
 */
using System;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostInstanceDeleteMessageToInstanceRequest : PostMessageToInstanceRequest
    {
        protected override MessageType MessageType => MessageType.InstanceDelete;

        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        /// <summary>
        /// CreateRequestUrl throws NotSupportedException here because reading ApiUrl throws.
        /// </summary>
        protected override string ApiUrl => throw new NotSupportedException();

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            // The inherited Validate checks that InstanceId is not empty.
            message.RecordId = InstanceId;
            return message;
        }
    }
}
