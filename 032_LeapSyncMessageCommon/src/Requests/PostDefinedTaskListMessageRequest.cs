/*
 * Firm-wide UpdateDefinedTaskList request for one task list, with its XML. ToMessage keys the
 * message by TaskListId, and Validate requires the id and the XML in that order.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/definedtasklist
    public class PostDefinedTaskListMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid TaskListId { get; set; }

        public string TaskListXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateDefinedTaskList;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/definedtasklist";

        /// <summary>
        /// TaskListXml becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => TaskListXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // The task list id becomes RecordId, with no ParentRecordId.
            message.RecordId = TaskListId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This runs after the base checks. Guid.Empty is treated as a missing id.
            if (TaskListId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(TaskListId)} must not be empty.");
            }

            // XML made up only of whitespace is rejected as missing.
            if (string.IsNullOrWhiteSpace(TaskListXml))
            {
                throw new BadDataException($"{nameof(TaskListXml)} must not be null or empty.");
            }
        }
    }
}
