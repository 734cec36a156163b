/*
 * Firm-wide UpdateCustomPrecedent request that carries one precedent's XML, keyed by its id.
 * ToMessage puts the id in RecordId, and Validate checks the id and then the XML.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/customprecedent
    public class PostCustomPrecedentMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid CustomPrecedentId { get; set; }

        public string CustomPrecedentXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateCustomPrecedent;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/customprecedent";

        /// <summary>
        /// The precedent XML becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => CustomPrecedentXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // The precedent id becomes RecordId on the message the base built.
            message.RecordId = CustomPrecedentId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // These checks run after base.Validate. An empty Guid (all zeros) fails here before
            // the XML is looked at.
            if (CustomPrecedentId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(CustomPrecedentId)} must not be empty.");
            }

            // A blank or whitespace-only XML string fails.
            if (string.IsNullOrWhiteSpace(CustomPrecedentXml))
            {
                throw new BadDataException($"{nameof(CustomPrecedentXml)} must not be null or empty.");
            }
        }
    }
}
