/*
 * Topic for one person within a firm. The constructor fixes the firm id, person id and finder, and
 * the subscriber list comes from the finder's person query.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public class PersonTopic : Topic
    {
        public PersonTopic(Guid firmId, Guid personId, ITopicSubscriberFinder topicSubscriberFinder)
        {
            FirmGuid = firmId;
            Id = personId;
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
            return await TopicSubscriberFinder.GetInstancesSubscribedToThePersonAsync(FirmGuid, Id);
        }
    }
}
