/*
 * Asks every instance of the firm to update its content database. The file URL travels in
 * MessageFile rather than as XML.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostContentDatabaseMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string ContentDatabaseFileUrl { get; set; }

        protected override MessageType MessageType => MessageType.UpdateContentDatabase;

        /// <summary>
        /// MessageXml stays null here, so GetDiscardType skips the IsNew check and always returns
        /// MessageType.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/contentdatabase";

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.MessageFile = ContentDatabaseFileUrl;
            return message;
        }

        public override void Validate()
        {
            // FirmId is checked first, then the file URL, which must hold at least one
            // non-whitespace character.
            base.Validate();

            if (string.IsNullOrWhiteSpace(ContentDatabaseFileUrl))
                throw new BadDataException("ContentDatabaseFileUrl must not be null or empty.");
        }
    }
}
