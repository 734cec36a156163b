/*
 * Request posting a task update to the instances subscribed to a matter. The task XML is supplied
 * as MessageXml, the task id becomes RecordId, and the matter becomes the parent record.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostTaskMessageRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        public Guid TaskId { get; set; }
        public string TaskXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateTask;
        /// <summary>
        /// DiscardType.None is chosen here, unlike the record-and-type rule of the other
        /// id-carrying requests.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.None;
        protected override string ApiUrl => "api/v1/type/task";
        protected override string MessageXml => TaskXml;

        public override Message ToMessage()
        {
            // The base message is built first, then RecordId and ParentRecordId are overwritten
            // with the task and matter ids.
            var message = base.ToMessage();
            message.RecordId = TaskId;
            message.ParentRecordId = MatterId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            if (TaskId == Guid.Empty)
            {
                throw new BadDataException("TaskId must not be empty.");
            }

            // Whitespace-only XML is rejected as well as null or empty XML.
            if (string.IsNullOrWhiteSpace(TaskXml))
            {
                throw new BadDataException("TaskXml must not be null or empty.");
            }
        }
    }
}
