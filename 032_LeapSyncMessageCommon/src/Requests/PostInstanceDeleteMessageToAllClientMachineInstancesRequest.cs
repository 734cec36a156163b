/*
 * Instance-delete message sent to the instances on one client machine of the firm, with the
 * deleted instance's id as RecordId.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostInstanceDeleteMessageToAllClientMachineInstancesRequest : PostMessageToClientMachineInstancesRequest
    {
        public Guid InstanceId { get; set; }

        protected override MessageType MessageType => MessageType.InstanceDelete;

        /// <summary>
        /// There is no MessageXml, so GetDiscardType always returns RecordIdAndMessageType.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        /// <summary>
        /// Reading ApiUrl throws, so CreateRequestUrl throws NotSupportedException for this type.
        /// </summary>
        protected override string ApiUrl => throw new NotSupportedException();

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.RecordId = InstanceId;
            return message;
        }

        public override void Validate()
        {
            // The base checks FirmId and ClientMachineName before InstanceId is checked here.
            base.Validate();

            if (InstanceId == Guid.Empty)
                throw new BadDataException("InstanceId must not be empty.");
        }
    }
}
