/*
 * Recurring matter notice sent to every instance of the firm, with RecurringMatterId as the
 * RecordId and no XML body.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostRecurringMatterMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid RecurringMatterId { get; set; }

        protected override MessageType MessageType => MessageType.RecurringMatter;

        /// <summary>
        /// Without MessageXml, GetDiscardType always returns RecordIdAndMessageType.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/recurringmatter";

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.RecordId = RecurringMatterId;
            return message;
        }

        public override void Validate()
        {
            // FirmId is checked before RecurringMatterId.
            base.Validate();

            if (RecurringMatterId == Guid.Empty)
                throw new BadDataException("RecurringMatterId must not be empty.");
        }
    }
}
