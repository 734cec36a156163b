/*
 * Firm-wide request that carries the firm's accounting preferences XML as an AccPreferences
 * message. Validate must pass before the XML is sent on.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/accpreferences
    public class PostAccPreferencesMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string AccPreferencesXml { get; set; }

        protected override MessageType MessageType => MessageType.AccPreferences;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/accpreferences";

        /// <summary>
        /// The override hands AccPreferencesXml to the base request as the message payload.
        /// </summary>
        protected override string MessageXml => AccPreferencesXml;

        public override void Validate()
        {
            base.Validate();

            // This runs after the base checks, so base errors surface first. Whitespace-only XML
            // such as "   " is rejected just like null.
            if (string.IsNullOrWhiteSpace(AccPreferencesXml))
            {
                throw new BadDataException($"{nameof(AccPreferencesXml)} must not be null or empty.");
            }
        }
    }
}
