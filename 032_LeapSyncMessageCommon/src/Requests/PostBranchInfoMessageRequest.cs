/*
 * Firm-wide UpdateBranchInfo request that carries branch XML. Validate requires the XML after the
 * base checks.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;

namespace Leap.SyncMessage.Common.Requests
{
    //POST /v1/messages/type/branchinfo
    public class PostBranchInfoMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string BranchXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateBranchInfo;

        protected override DiscardType DiscardType => DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/branchinfo";

        /// <summary>
        /// BranchXml becomes the message payload through this override.
        /// </summary>
        protected override string MessageXml => BranchXml;

        public override void Validate()
        {
            base.Validate();

            // A null, empty or whitespace-only value such as "  " throws BadDataException.
            if (string.IsNullOrWhiteSpace(BranchXml))
            {
                throw new BadDataException($"{nameof(BranchXml)} must not be null or empty.");
            }
        }
    }
}
