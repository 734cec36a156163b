/*
 * UpdatedDocument request sent through the instance-targeted base request, keyed only by the
 * document id. It carries no XML of its own.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/document
    public class PostDocumentMessageRequest : PostMessageToInstanceRequest
    {
        public Guid DocumentId { get; set; }

        protected override MessageType MessageType => MessageType.UpdatedDocument;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/document";

        /// <summary>
        /// The base message gets the document id as RecordId; nothing else is added.
        /// </summary>
        public override Message ToMessage()
        {
            var message = base.ToMessage();

            message.RecordId = DocumentId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This runs after base.Validate, and an all-zero Guid is rejected.
            if (DocumentId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(DocumentId)} must not be empty.");
            }
        }
    }
}
