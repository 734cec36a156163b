/*
 * Sends a person list entry to every instance of the firm, with the XML as the body and PersonId
 * as the RecordId.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostPersonListEntryMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid PersonId { get; set; }

        public string PersonListEntryXml { get; set; }

        protected override MessageType MessageType => MessageType.PersonListEntry;

        /// <summary>
        /// Because the body is XML, GetDiscardType parses it and may return None when IsNew accepts
        /// its root. Malformed XML throws there.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/personlistEntry";

        protected override string MessageXml => PersonListEntryXml;

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.RecordId = PersonId;
            return message;
        }

        public override void Validate()
        {
            // The checks run in order: FirmId, then PersonId, then the XML.
            base.Validate();

            if (PersonId == Guid.Empty)
                throw new BadDataException("PersonId must not be empty.");

            if (string.IsNullOrWhiteSpace(PersonListEntryXml))
                throw new BadDataException("PersonListEntryXml must not be null or empty.");
        }
    }
}
