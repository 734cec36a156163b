/*
 * Base for messages to instances subscribed to a matter. The receiver wraps a MatterTopic built
 * from FirmId, MatterId and the subscriber finder.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToInstancesSubscribedToTheMatterRequest : PostMessageRequest
    {
        public Guid MatterId { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new TopicMessageReceiver(new MatterTopic(FirmId, MatterId, topicSubscriberFinder));
        }

        public override void Validate()
        {
            base.Validate();

            // Checked after FirmId, and Guid.Empty fails.
            if (MatterId == Guid.Empty)
                throw new BadDataException("MatterId must not be empty.");
        }
    }
}
