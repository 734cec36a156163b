/*
 * Request posting a staff info update to all firm instances. The staff XML is supplied as
 * MessageXml, the staff id becomes RecordId, and Validate requires both after the base checks.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostStaffInfoMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid StaffId { get; set; }
        public string StaffXml { get; set; }
        public bool IsStaffSecurityUpdated { get; set; }

        protected override MessageType MessageType => MessageType.StaffInfoUpdate;
        /// <summary>
        /// Discarding is keyed on record id and message type, so updates for different staff are
        /// told apart.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;
        protected override string ApiUrl => "api/v1/type/staffinfo";
        protected override string MessageXml => StaffXml;

        public override Message ToMessage()
        {
            // The base message is built first and only RecordId is overwritten with the staff id.
            var message = base.ToMessage();
            message.RecordId = StaffId;

            return message;
        }

        public override void Validate()
        {
            // The base validation runs first, so its errors come before the staff checks.
            base.Validate();

            if (StaffId == Guid.Empty)
            {
                throw new BadDataException("StaffId must not be empty.");
            }

            // Whitespace-only XML is rejected as well as null or empty XML.
            if (string.IsNullOrWhiteSpace(StaffXml))
            {
                throw new BadDataException("StaffXml must not be null or empty.");
            }
        }
    }
}
