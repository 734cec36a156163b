/*
 * Firm-wide CardListEntry request keyed by the card id. The combined card-and-list-entry request
 * builds one of these next to a PostCardMessageRequest, copying FirmId, CardId and the XML.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/cardlistentry
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostCardListEntryMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid CardId { get; set; }

        public string CardListEntryXml { get; set; }

        protected override MessageType MessageType => MessageType.CardListEntry;

        /// <summary>
        /// Paired with RecordId set from CardId in ToMessage below.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/cardlistentry";

        protected override string MessageXml => CardListEntryXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // The card id becomes the message's RecordId, and no ParentRecordId is set here.
            message.RecordId = CardId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This check comes after base.Validate and before the XML check, so an empty CardId
            // with blank XML reports CardId.
            if (CardId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(CardId)} must not be empty.");
            }

            // This check runs only if CardId is set. Whitespace-only XML is treated as missing.
            if (string.IsNullOrWhiteSpace(CardListEntryXml))
            {
                throw new BadDataException($"{nameof(CardListEntryXml)} must not be null or empty.");
            }
        }
    }
}
