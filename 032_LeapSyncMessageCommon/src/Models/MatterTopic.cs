/*
 * Topic for one matter within a firm. The constructor fixes the firm id, matter id and finder, and
 * the subscriber list comes from the finder's matter query.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public class MatterTopic : Topic
    {
        public MatterTopic(Guid firmId, Guid matterId, ITopicSubscriberFinder topicSubscriberFinder)
        {
            FirmGuid = firmId;
            Id = matterId;
            TopicSubscriberFinder = topicSubscriberFinder;
        }
        public override Guid Id { get; }
        public override Guid FirmGuid { get; }
        /// <summary>
        /// Each call queries the finder again; caching happens only when a MessageReceiver wraps
        /// the topic.
        /// </summary>
        public override async Task<IEnumerable<Guid>> SubscribedInstancesAsync()
        {
            return await TopicSubscriberFinder.GetInstancesSubscribedToTheMatterAsync(FirmGuid,Id);
        }
    }
}
