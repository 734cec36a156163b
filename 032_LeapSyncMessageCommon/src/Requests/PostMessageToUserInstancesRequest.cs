/*
 * Base for messages to a user's instances. The receiver wraps a UserTopic built from FirmId,
 * UserId and the subscriber finder.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToUserInstancesRequest : PostMessageRequest
    {
        public Guid UserId { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new TopicMessageReceiver(new UserTopic(FirmId, UserId, topicSubscriberFinder));
        }

        public override void Validate()
        {
            base.Validate();

            // Checked after FirmId, and Guid.Empty fails.
            if (UserId == Guid.Empty)
                throw new BadDataException("UserId must not be empty.");
        }
    }
}
