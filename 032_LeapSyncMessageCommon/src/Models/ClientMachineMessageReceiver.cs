/*
 * Receiver that targets the instances the finder reports for one named client machine in the firm.
 * MessageReceiver calls LoadInstancesAsync on the first GetInstancesAsync and reuses that list
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Models
{
    public class ClientMachineMessageReceiver : MessageReceiver
    {
        private readonly string _clientMachineName;
        private readonly ITopicSubscriberFinder _topicSubscriberFinder;

        public ClientMachineMessageReceiver(Guid firmId, string clientMachineName, ITopicSubscriberFinder topicSubscriberFinder) : base(firmId)
        {
            _clientMachineName = clientMachineName;
            _topicSubscriberFinder = topicSubscriberFinder;
        }

        /// <summary>
        /// The machine name reaches the finder unchecked, so a null or empty name is left to the
        /// finder to handle.
        /// </summary>
        protected override async Task<IEnumerable<Guid>> LoadInstancesAsync()
        {
            return await _topicSubscriberFinder.GetClientMachineInstancesAsync(FirmId, _clientMachineName);
        }
    }
}
