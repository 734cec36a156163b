/*
 * Sends a batch of matter status changes to every instance of the firm as one XML list built from
 * MatterStatusList. An empty list fails validation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public class PostMatterStatusUpdateListMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public List<MatterStatus> MatterStatusList { get; set; }

        public PostMatterStatusUpdateListMessageRequest()
        {
            // Starting with an empty list keeps ToMessageXml and Validate from dereferencing null,
            // unless a caller assigns null.
            MatterStatusList = new List<MatterStatus>();
        }

        protected override MessageType MessageType => MessageType.MatterStatusUpdateList;

        /// <summary>
        /// With None, GetDiscardType returns before it parses the XML.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.None;

        protected override string ApiUrl => "api/v1/type/matterstatusupdates";

        protected override string MessageXml => ToMessageXml();

        private string ToMessageXml()
        {
            // Example: entries (A, "Open") and (B, null) give a MatterStatusUpdates root holding
            // Matter id=A status=Open and Matter id=B. A null content argument adds no attribute.
            var messageXml = new XElement("MatterStatusUpdates");
            foreach (var matterStatus in MatterStatusList)
            {
                messageXml.Add(new XElement("Matter",
                    new XAttribute("id", matterStatus.MatterId),                    
                    matterStatus.Status == null ? null : new XAttribute("status", matterStatus.Status)));
            }

            return messageXml.ToString();
        }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new FirmMessageReceiver(FirmId, topicSubscriberFinder);
        }

        public override void Validate()
        {
            base.Validate();

            // Fails when the list has no entries. A list set to null would throw from Any instead.
            if (!MatterStatusList.Any())
                throw new BadDataException("MatterStatusList must not be empty.");
        }
    }

    /// <summary>
    /// One entry of the list. A null Status leaves the status attribute out of the XML.
    /// </summary>
    public class MatterStatus
    {
        public Guid MatterId { get; set; }
        public string Status { get; set; }
    }
}
