/*
 * Matter-subscription request carrying a matter's document folder XML. The message is keyed by the
 * matter id, since no separate folder id exists here.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/matterdocfolder
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostMatterDocFolderMessageRequest : PostMessageToInstancesSubscribedToTheMatterRequest
    {
        public string FolderXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateMatterDocFolder;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/matterdocfolder";

        /// <summary>
        /// FolderXml becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => FolderXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // RecordId is MatterId, which is inherited from the matter-subscription base, so it
            // comes from there rather than from a folder id.
            message.RecordId = MatterId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This override checks only FolderXml; any MatterId rule is left to base.Validate.
            if (string.IsNullOrWhiteSpace(FolderXml))
            {
                throw new BadDataException($"{nameof(FolderXml)} must not be null or empty.");
            }
        }
    }
}
