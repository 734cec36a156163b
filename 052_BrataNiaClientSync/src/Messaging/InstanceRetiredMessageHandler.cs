/*
 * Reacts to the instance being retired by emptying the sync message queue, then raising one event
 * that stops polling and a second that carries the retired instance id.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Messaging
{
    class InstanceRetiredMessageHandler : AbstractMessageHandler
    {
        private readonly ISyncMessageQueue _queue;

        public InstanceRetiredMessageHandler():
            base(MessageType.InstanceRetired)
        {
            // The queue is resolved once, when the handler is constructed, not on each message.
            _queue = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageQueue>();
        }

        public override void Handle(Message message)
        {
            _queue.Clear();
            Log.Info("peek message " + message.MessageId);
            DomainEvents.RaiseEvent(new DisablePollingEvent());
            DomainEvents.RaiseEvent(new InstanceRetiredEvent(message.InstanceId));
        }
    }
}
