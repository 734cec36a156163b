/*
 * Base for messages to every instance of a firm. The receiver is a FirmMessageReceiver built from
 * FirmId and the subscriber finder.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToAllInstancesOfTheFirmRequest : PostMessageRequest
    {
        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new FirmMessageReceiver(FirmId, topicSubscriberFinder);
        }
    }
}
