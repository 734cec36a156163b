/*
 * Topic for one user within a firm. The constructor fixes the firm id, user id and finder, and the
 * instances come from the finder's user query.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public class UserTopic : Topic
    {
        public UserTopic(Guid firmId, Guid userId, ITopicSubscriberFinder topicSubscriberFinder)
        {
            FirmGuid = firmId;
            Id = userId;
            TopicSubscriberFinder = topicSubscriberFinder;
        }

        public override Guid Id { get; }
        public override Guid FirmGuid { get; }
        /// <summary>
        /// Each call queries the finder again; caching happens only in a wrapping MessageReceiver.
        /// </summary>
        public override async Task<IEnumerable<Guid>> SubscribedInstancesAsync()
        {
            return await TopicSubscriberFinder.GetUserInstancesAsync(FirmGuid, Id);
        }
    }
}
