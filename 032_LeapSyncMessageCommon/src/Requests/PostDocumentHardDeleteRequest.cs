/*
 * Hard-delete notice for one document, sent to the instances subscribed to its matter. The
 * document id becomes the RecordId, and the body is XML built from both ids.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostDocumentHardDeleteRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        public Guid DocumentId { get; set; }

        protected override MessageType MessageType => MessageType.DocumentHardDelete;

        protected override DiscardType DiscardType => Requests.DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/documentHardDelete";

        /// <summary>
        /// Rebuilt on each read as a Message element with DocumentId and MatterId children, each
        /// holding the Guid's default hyphenated string. GetDiscardType parses this XML.
        /// </summary>
        protected override string MessageXml => new XElement("Message", new XElement("DocumentId", DocumentId.ToString()), new XElement("MatterId", MatterId.ToString())).ToString();

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.RecordId = DocumentId;
            return message;
        }

        public override void Validate()
        {
            base.Validate();

            if (DocumentId == Guid.Empty)
                throw new BadDataException("DocumentId must not be empty.");
        }
    }
}
