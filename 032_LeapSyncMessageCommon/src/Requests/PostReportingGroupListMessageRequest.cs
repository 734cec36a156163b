/*
 * Sends reporting group list XML to every instance of the firm as the message body. Blank XML
 * fails validation.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostReportingGroupListMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string ReportingGroupListXml { get; set; }

        protected override MessageType MessageType => MessageType.ReportingGroupList;

        /// <summary>
        /// GetDiscardType parses this XML and returns None when IsNew accepts its root, otherwise
        /// MessageType. Malformed XML throws there.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.MessageType;

        protected override string ApiUrl => "api/v1/type/reportinggrouplist";

        protected override string MessageXml => ReportingGroupListXml;

        public override void Validate()
        {
            base.Validate();

            if (string.IsNullOrWhiteSpace(ReportingGroupListXml))
                throw new BadDataException("ReportingGroupListXml must not be null or empty.");
        }
    }
}
