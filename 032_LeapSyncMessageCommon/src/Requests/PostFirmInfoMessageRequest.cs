/*
 * Firm-wide FirmInfoUpdate request that carries the firm XML. Validate requires it after the base
 * checks.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/firminfo
    public class PostFirmInfoMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string FirmXml { get; set; }

        protected override MessageType MessageType => MessageType.FirmInfoUpdate;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/firminfo";

        /// <summary>
        /// FirmXml becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => FirmXml;

        public override void Validate()
        {
            base.Validate();

            // Null, empty or whitespace-only FirmXml throws BadDataException.
            if (string.IsNullOrWhiteSpace(FirmXml))
            {
                throw new BadDataException($"{nameof(FirmXml)} must not be null or empty.");
            }
        }
    }
}
