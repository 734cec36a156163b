/*
 * Firm-wide request carrying a Word template version list as MessageXml, with a discard rule keyed
 * on type alone and Notify overridden to false.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostWordTemplateVersionListMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public string WordTemplateVersionListXml { get; set; }

        protected override MessageType MessageType => MessageType.UpdateWordTemplateVersionList;
        protected override DiscardType DiscardType => DiscardType.MessageType;
        protected override string ApiUrl => "api/v1/type/wordtemplateversionlist";
        protected override string MessageXml => WordTemplateVersionListXml;
        protected override bool Notify => false;

        /// <summary>
        /// ToMessage is not overridden, so RecordId is left as the base sets it; only the XML is
        /// checked here, after the base checks.
        /// </summary>
        public override void Validate()
        {
            base.Validate();

            // Whitespace-only XML is rejected as well as null or empty XML.
            if (string.IsNullOrWhiteSpace(WordTemplateVersionListXml))
            {
                throw new BadDataException("WordTemplateVersionListXml must not be null or empty.");
            }
        }
    }
}
