/*
 * Sends an options XML message to every instance of the firm, or to just one instance when
 * InstanceId is set.
 */
using System;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Write;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public class OptionsMessageRequest : PostMessageToAllInstancesOfTheFirmRequest
    {
        public Guid? InstanceId { get; set; }
        public string OptionsXml { get; set; }

        protected override string ApiUrl => "api/v1/type/options";

        protected override MessageType MessageType => MessageType.Options;

        /// <summary>
        /// With None, GetDiscardType returns None without parsing OptionsXml.
        /// </summary>
        protected override DiscardType DiscardType => Requests.DiscardType.None;

        protected override string MessageXml => OptionsXml;

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            // Example: a set InstanceId gives an InstanceMessageReceiver over that one id, while
            // null falls back to the firm-wide receiver.
            if (InstanceId.HasValue)
                return new InstanceMessageReceiver(FirmId, new[] { InstanceId.Value });
            else
                return base.GetMessageReceiver(topicSubscriberFinder);
        }
    }
}
