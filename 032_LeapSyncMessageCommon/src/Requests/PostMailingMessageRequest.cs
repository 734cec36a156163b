/*
 * Firm-wide Mailing request identified only by MailingId, with no XML payload. ToMessage stamps
 * the id as RecordId, and Validate refuses an empty id.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/mailing
    public class PostMailingMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid MailingId { get; set; }

        protected override MessageType MessageType => MessageType.Mailing;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/mailing";

        /// <summary>
        /// RecordId comes from MailingId. No MessageXml is overridden in this class.
        /// </summary>
        public override Message ToMessage()
        {
            var message = base.ToMessage();

            message.RecordId = MailingId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This runs after the base checks. Guid.Empty is rejected because it would leave the
            // message with no record to point at.
            if (MailingId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(MailingId)} must not be empty.");
            }
        }
    }
}
