/*
 * Adapts a Topic to MessageReceiver, taking the firm id from the topic and loading instances from
 * its subscribers.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Leap.SyncMessage.Common.Models
{
    internal class TopicMessageReceiver : MessageReceiver
    {
        private readonly Topic _topic;

        /// <summary>
        /// topic is read for FirmGuid before it is stored, so a null topic throws at construction.
        /// </summary>
        public TopicMessageReceiver(Topic topic) : base(topic.FirmGuid)
        {
            _topic = topic;
        }

        protected override async Task<IEnumerable<Guid>> LoadInstancesAsync()
        {
            return await _topic.SubscribedInstancesAsync();
        }
    }
}
