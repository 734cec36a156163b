/*
 * Receiver for the instances the finder reports as active for the firm. The list is fetched on the
 * first GetInstancesAsync and then served from the MessageReceiver cache.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public class FirmMessageReceiver : MessageReceiver
    {
        private readonly ITopicSubscriberFinder _topicSubscriberFinder;
        public FirmMessageReceiver(Guid firmId, ITopicSubscriberFinder topicSubscriberFinder) : base(firmId)
        {
            _topicSubscriberFinder = topicSubscriberFinder;
        }

        protected override async Task<IEnumerable<Guid>> LoadInstancesAsync()
        {
            return await _topicSubscriberFinder.GetFirmActiveInstancesAsync(FirmId);
        }
    }
}
