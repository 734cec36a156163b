/*
 * Topic for one card within a firm. The constructor fixes the firm id, card id and finder, and the
 * subscriber list comes from the finder's card query.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public class CardTopic : Topic
    {
        public CardTopic(Guid firmId, Guid cardId, ITopicSubscriberFinder topicSubscriberFinder)
        {
            FirmGuid = firmId;
            Id = cardId;
            TopicSubscriberFinder = topicSubscriberFinder;
        }

        public override Guid Id { get; }
        public override Guid FirmGuid { get; }
        /// <summary>
        /// Each call queries the finder again; the result is cached only once it goes through a
        /// MessageReceiver such as TopicMessageReceiver.
        /// </summary>
        public override async Task<IEnumerable<Guid>> SubscribedInstancesAsync()
        {
            return await TopicSubscriberFinder.GetInstancesSubscribedToTheCardAsync(FirmGuid, Id);
        }
    }
}
