/*
 * Sends profiles XML to every instance of the firm as the message body. Blank XML fails
 * validation.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostProfilesMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string ProfilesXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateProfiles;

        /// <summary>
        /// With None, GetDiscardType returns before it parses ProfilesXml.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.None;

        protected override string ApiUrl => "api/v1/type/profiles";

        protected override string MessageXml => ProfilesXml;

        public override void Validate()
        {
            base.Validate();

            if (string.IsNullOrWhiteSpace(ProfilesXml))
                throw new BadDataException("ProfilesXml must not be null or empty.");
        }
    }
}
