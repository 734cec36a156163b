/*
 * Request posting a tax code update to all firm instances. The tax code XML is supplied as
 * MessageXml, its id becomes RecordId, and Validate requires both after the base checks.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostTaxCodeMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid TaxCodeId { get; set; }
        public string TaxCodeXml { get; set; }

        protected override MessageType MessageType => MessageType.TaxCodeUpdate;
        /// <summary>
        /// Discarding is keyed on record id and message type, so different tax codes are told
        /// apart.
        /// </summary>
        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;
        protected override string ApiUrl => "api/v1/type/taxcode";
        protected override string MessageXml => TaxCodeXml;

        public override Message ToMessage()
        {
            // The base message is built first and only RecordId is overwritten with the tax code
            // id.
            var message = base.ToMessage();
            message.RecordId = TaxCodeId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            if (TaxCodeId == Guid.Empty)
            {
                throw new BadDataException("TaxCodeId must not be empty.");
            }

            // Whitespace-only XML is rejected as well as null or empty XML.
            if (string.IsNullOrWhiteSpace(TaxCodeXml))
            {
                throw new BadDataException("TaxCodeXml must not be null or empty.");
            }
        }
    }
}
