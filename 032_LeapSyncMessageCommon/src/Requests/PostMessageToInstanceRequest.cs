/*
 * Base for messages to a single instance. The receiver wraps InstanceId alone in a one-element
 * array together with FirmId.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToInstanceRequest : PostMessageRequest
    {
        public Guid InstanceId { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new InstanceMessageReceiver(FirmId, new[] { InstanceId });
        }

        public override void Validate()
        {
            base.Validate();
            
            // Runs after the FirmId check, and Guid.Empty fails.
            if (InstanceId == Guid.Empty)
                throw new BadDataException("InstanceId must not be empty.");
        }
    }
}
