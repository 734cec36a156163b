/*
 * Request posting a task code update to all firm instances. The task code XML is supplied as
 * MessageXml, its id becomes RecordId, and Validate requires both after the base checks.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostTaskCodeMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid TaskCodeId { get; set; }
        public string TaskCodeXml { get; set; }

        protected override MessageType MessageType => MessageType.TaskCodeUpdate;
        /// <summary>
        /// Discarding is keyed on record id and message type, so different task codes are told
        /// apart.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;
        protected override string ApiUrl => "api/v1/type/taskcode";
        protected override string MessageXml => TaskCodeXml;

        public override Message ToMessage()
        {
            // The base message is built first and only RecordId is overwritten with the task code
            // id.
            var message = base.ToMessage();
            message.RecordId = TaskCodeId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            if (TaskCodeId == Guid.Empty)
            {
                throw new BadDataException("TaskCodeId must not be empty.");
            }

            // Whitespace-only XML is rejected as well as null or empty XML.
            if (string.IsNullOrWhiteSpace(TaskCodeXml))
            {
                throw new BadDataException("TaskCodeXml must not be null or empty.");
            }
        }
    }
}
