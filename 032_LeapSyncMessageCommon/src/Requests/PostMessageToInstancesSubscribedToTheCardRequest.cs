/*
 * Base for messages to instances subscribed to a card. The receiver wraps a CardTopic built from
 * FirmId, CardId and the subscriber finder.
 */
using System;
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToInstancesSubscribedToTheCardRequest : PostMessageRequest
    {
        public Guid CardId { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new TopicMessageReceiver(new CardTopic(FirmId, CardId, topicSubscriberFinder));
        }

        public override void Validate()
        {
            base.Validate();

            // Checked after FirmId, and Guid.Empty fails.
            if (CardId == Guid.Empty)
                throw new BadDataException("CardId must not be empty.");
        }
    }
}
