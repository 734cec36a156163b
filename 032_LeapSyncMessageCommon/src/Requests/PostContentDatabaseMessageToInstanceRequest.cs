/*
 * Same content database update as the firm-wide request, but sent only to the instance in
 * InstanceId, with the file URL carried in MessageFile.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostContentDatabaseMessageToInstanceRequest : PostMessageToInstanceRequest
    {
        public string ContentDatabaseFileUrl { get; set; }

        protected override MessageType MessageType => MessageType.UpdateContentDatabase;

        /// <summary>
        /// With no MessageXml, GetDiscardType always returns InstanceIdAndMessageType for this
        /// request.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.InstanceIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/contentdatabase/instance";

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.MessageFile = ContentDatabaseFileUrl;
            return message;
        }

        public override void Validate()
        {
            // The checks run in order: FirmId, then InstanceId, then the file URL here.
            base.Validate();

            if (string.IsNullOrWhiteSpace(ContentDatabaseFileUrl))
                throw new BadDataException("ContentDatabaseFileUrl must not be null or empty.");
        }
    }
}
