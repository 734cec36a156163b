/*
 * Posts a document list entry to chosen instances, including the folder the document sits in.
 * ToMessage builds a private Message subtype that adds FolderId, and that subtype turns itself
 * into a Pubnub payload that also carries FolderId. Validate requires the document id, XML, matter
 * id and folder id, checked in that order.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/doclistentry
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostDocListEntryMessageRequest : PostMessageToInstancesRequest
    {
        /// <summary>
        /// Message subtype that exists so that FolderId reaches the Pubnub payload. Other code only
        /// sees it as a Message.
        /// </summary>
        private class DocListEntryMessage : Message
        {
            public Guid FolderId { get; set; }

            /// <summary>
            /// This copies the header fields and FolderId into the Pubnub payload. MessageXml is
            /// not among the copied fields.
            /// </summary>
            public override PubnubWriteMessage ToPubnubMessage()
            {
                return new PubnubDocListEntryMessage
                {
                    MessageType = MessageType.ToString(),
                    RecordId = RecordId,
                    ParentRecordId = ParentRecordId,
                    InstanceIds = InstanceIds,
                    FolderId = FolderId
                };
            }
        }

        /// <summary>
        /// Pubnub payload shape with the extra FolderId field.
        /// </summary>
        private class PubnubDocListEntryMessage : PubnubWriteMessage
        {
            public Guid FolderId { get; set; }
        }

        public Guid DocumentId { get; set; }

        public string DocListEntryXml { get; set; }

        public Guid MatterId { get; set; }

        public Guid FolderId { get; set; }

        protected override MessageType MessageType => MessageType.UpdateDocListEntry;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/doclistentry";

        protected override string MessageXml => DocListEntryXml;

        /// <summary>
        /// This builds the message directly instead of calling base.ToMessage, so only the fields
        /// listed here are set. RecordId is the document and ParentRecordId is the matter.
        /// </summary>
        public override Message ToMessage()
        {
            return new DocListEntryMessage
            {
                FirmId = FirmId,
                MessageType = MessageType,
                MessageXml = MessageXml,
                RecordId = DocumentId,
                ParentRecordId = MatterId,
                FolderId = FolderId
            };
        }

        /// <summary>
        /// Each check throws on the first failure. A request missing both DocumentId and FolderId
        /// reports DocumentId.
        /// </summary>
        public override void Validate()
        {
            base.Validate();

            if (DocumentId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(DocumentId)} must not be empty.");
            }

            // Whitespace-only XML is treated as missing.
            if (string.IsNullOrWhiteSpace(DocListEntryXml))
            {
                throw new BadDataException($"{nameof(DocListEntryXml)} must not be null or empty.");
            }

            if (MatterId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(MatterId)} must not be empty.");
            }

            // FolderId must be set because it is copied into the Pubnub payload.
            if (FolderId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(FolderId)} must not be empty.");
            }
        }
    }
}
