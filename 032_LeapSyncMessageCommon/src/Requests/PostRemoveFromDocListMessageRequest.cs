/*
 * Removes a document from the document list on instances subscribed to its matter. The caller's
 * XML is the body and DocumentId is the RecordId.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostRemoveFromDocListMessageRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        public Guid DocumentId { get; set; }

        public string RemoveFromDocListXml { get; set; }

        protected override MessageType MessageType => MessageType.RemoveFromDocList;

        /// <summary>
        /// GetDiscardType parses RemoveFromDocListXml and returns None if IsNew accepts its root.
        /// Malformed XML throws there.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/removefromdoclist";

        protected override string MessageXml => RemoveFromDocListXml;

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.RecordId = DocumentId;
            return message;
        }

        public override void Validate()
        {
            // The checks run in order: FirmId, MatterId, DocumentId, then the XML.
            base.Validate();

            if (DocumentId == Guid.Empty)
                throw new BadDataException("DocumentId must not be empty.");

            if (string.IsNullOrWhiteSpace(RemoveFromDocListXml))
                throw new BadDataException("RemoveFromDocListXml must not be null or empty.");
        }
    }
}
