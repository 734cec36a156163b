/*
 * Asks every instance of the firm to update its matter types. The file reference travels in
 * MessageFile rather than as XML.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostMatterTypesMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string MatterTypesFile { get; set; }

        protected override MessageType MessageType => MessageType.UpdateMatterTypes;

        /// <summary>
        /// MessageXml stays null, so GetDiscardType always returns MessageType here.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/mattertypes";

        public override Message ToMessage()
        {
            Message message = base.ToMessage();
            message.MessageFile = MatterTypesFile;
            return message;
        }

        public override void Validate()
        {
            // FirmId is checked first, then MatterTypesFile must contain at least one
            // non-whitespace character.
            base.Validate();

            if (string.IsNullOrWhiteSpace(MatterTypesFile))
                throw new BadDataException("MatterTypesFile must not be null or empty.");
        }
    }
}
