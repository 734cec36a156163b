/*
 * Firm-wide UpdateLocalPrecedentChange request keyed by PrefId and carrying PrefsXml. ToMessage
 * stamps PrefId as RecordId, and Validate requires both the id and the XML.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/localprecedentchange
    public class PostLocalPrecedentChangeMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid PrefId { get; set; }

        public string PrefsXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateLocalPrecedentChange;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/localprecedentchange";

        /// <summary>
        /// PrefsXml becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => PrefsXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // PrefId becomes the message's RecordId on top of what the base sets.
            message.RecordId = PrefId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This check comes after base.Validate and before the XML check, so an empty PrefId is
            // reported first.
            if (PrefId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(PrefId)} must not be empty.");
            }

            // Whitespace-only PrefsXml is rejected the same way as null.
            if (string.IsNullOrWhiteSpace(PrefsXml))
            {
                throw new BadDataException($"{nameof(PrefsXml)} must not be null or empty.");
            }
        }
    }
}
