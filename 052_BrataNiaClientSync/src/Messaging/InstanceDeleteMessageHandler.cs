/*
 * Handles instance deletion. When the deleted record is the instance the message names, it empties
 * the sync message queue and raises events to stop polling and to report the deletion. Otherwise
 * it removes that instance from the local repository. Both dependencies come from the shared
 * object builder.
 */
using Leap.SyncMessage.Common.Exceptions;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using Newtonsoft.Json;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    class InstanceDeleteMessageHandler : AbstractMessageHandler
    {
        private readonly ISyncMessageQueue _queue;
        private readonly IInstanceRepository _instanceRepository;
        public InstanceDeleteMessageHandler()
            : base(MessageType.InstanceDelete)
        {
            _queue = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageQueue>();
            _instanceRepository = ObjectBuilderFactory.Instance().GetBuilder().Get<IInstanceRepository>();

        }

        public override void Handle(Message message)
        {
            // RecordId carries the deleted instance id. Without it, the whole message is
            // serialized into the exception text.
            if (!message.RecordId.HasValue)
            {
                throw new BadDataException("Can not find InstanceId from message. " + JsonConvert.SerializeObject(message));
            }
            Log.Info($"Peek message {message.MessageId}");
            // With InstanceId 7 and RecordId 7, the queue is cleared and the events fire. With
            // RecordId 9, only instance 9 is deleted locally.
            if (message.InstanceId == message.RecordId.Value)
            {
                // The queue is emptied before polling is disabled.
                _queue.Clear();
                DomainEvents.RaiseEvent(new DisablePollingEvent());
                DomainEvents.RaiseEvent(new InstanceDeletedEvent(message.InstanceId));
            }
            else
            {
                _instanceRepository.DeleteInstance(message.RecordId.Value);
            }
        }
    }
}
