/*
 * Firm-wide MatterListEntry request keyed by the matter id. The combined matter-and-list-entry
 * request builds one of these next to a PostMatterMessageRequest, copying FirmId, MatterId and
 * MatterListEntryXml, so the same checks apply there.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/matterlistentry
    //This request makes sure we only send relevant messages to relevant users and instances
    public class PostMatterListEntryMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid MatterId { get; set; }

        public string MatterListEntryXml { get; set; }

        protected override MessageType MessageType => MessageType.MatterListEntry;

        protected override DiscardType DiscardType => DiscardType.RecordIdAndMessageType;

        protected override string ApiUrl => "api/v1/type/matterlistentry";

        /// <summary>
        /// The list entry XML becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => MatterListEntryXml;

        public override Message ToMessage()
        {
            var message = base.ToMessage();

            // RecordId is the matter id, the same key the paired matter message uses.
            message.RecordId = MatterId;

            return message;
        }

        public override void Validate()
        {
            base.Validate();

            // This comes after base.Validate, so an empty MatterId with blank XML reports MatterId
            // first.
            if (MatterId == Guid.Empty)
            {
                throw new BadDataException($"{nameof(MatterId)} must not be empty.");
            }

            // This check runs only once MatterId is set, and whitespace-only XML such as "  "
            // fails.
            if (string.IsNullOrWhiteSpace(MatterListEntryXml))
            {
                throw new BadDataException($"{nameof(MatterListEntryXml)} must not be null or empty.");
            }
        }
    }
}
