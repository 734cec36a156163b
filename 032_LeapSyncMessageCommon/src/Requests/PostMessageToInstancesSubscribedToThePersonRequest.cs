/*
 * Base for messages to instances subscribed to a person. The receiver wraps a PersonTopic built
 * from FirmId, PersonId and the subscriber finder.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToInstancesSubscribedToThePersonRequest : PostMessageRequest
    {
        public Guid PersonId { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new TopicMessageReceiver(new PersonTopic(FirmId, PersonId, topicSubscriberFinder));
        }

        public override void Validate()
        {
            base.Validate();

            // Checked after FirmId, and Guid.Empty fails.
            if (PersonId == Guid.Empty)
                throw new BadDataException("PersonId must not be empty.");
        }
    }
}
