/*
 * Base for messages to the instances on one named client machine of a firm. The receiver is built
 * from FirmId and ClientMachineName.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Services;

namespace Leap.SyncMessage.Common.Requests
{
    public abstract class PostMessageToClientMachineInstancesRequest : PostMessageRequest
    {
        public string ClientMachineName { get; set; }

        public override MessageReceiver GetMessageReceiver(ITopicSubscriberFinder topicSubscriberFinder)
        {
            return new ClientMachineMessageReceiver(FirmId, ClientMachineName, topicSubscriberFinder);
        }

        public override void Validate()
        {
            base.Validate();

            // Checked after FirmId. A null, empty or whitespace-only name fails.
            if (string.IsNullOrWhiteSpace(ClientMachineName))
                throw new BadDataException("ClientMachineName must not be null or empty.");
        }
    }
}
