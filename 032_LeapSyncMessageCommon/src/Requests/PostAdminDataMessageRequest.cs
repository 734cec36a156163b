/*
 * Firm-wide UpdateAdminData request whose payload is a file reference rather than inline XML.
 * ToMessage puts AdminDataFile into MessageFile, and Validate requires it to be non-blank.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/admindata
    public class PostAdminDataMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string AdminDataFile { get; set; }

        protected override MessageType MessageType => MessageType.UpdateAdminData;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/admindata";

        /// <summary>
        /// This starts from the message the base builds and only adds MessageFile. No MessageXml is
        /// overridden, so the file reference is the payload here.
        /// </summary>
        public override Message ToMessage()
        {
            var message = base.ToMessage();

            //AdminDataFile actually contains file name not small xml as the name suggests
            message.MessageFile = AdminDataFile;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This runs after base.Validate. A blank value such as "  " is rejected, so a message
            // never goes out without a file reference.
            if (string.IsNullOrWhiteSpace(AdminDataFile))
            {
                throw new BadDataException($"{nameof(AdminDataFile)} must not be null or empty.");
            }
        }
    }
}
