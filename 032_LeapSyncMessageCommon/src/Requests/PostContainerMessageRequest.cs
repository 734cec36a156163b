/*
 * Firm-wide UpdateContainer request keyed by a container id, carrying the container XML. ToMessage
 * stamps the id as RecordId, and Validate requires both values.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/container
    public class PostContainerMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid ContainerId { get; set; }

        public string ContainerXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateContainer;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/container";

        /// <summary>
        /// ContainerXml becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => ContainerXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // RecordId is the container id, and the base-built message is otherwise left as is.
            message.RecordId = ContainerId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // Guid.Empty counts as missing, and this check is reported before the XML check.
            if (ContainerId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(ContainerId)} must not be empty.");
            }

            // Whitespace-only XML is rejected like null.
            if (string.IsNullOrWhiteSpace(ContainerXml))
            {
                throw new BadDataException($"{nameof(ContainerXml)} must not be null or empty.");
            }
        }
    }
}
