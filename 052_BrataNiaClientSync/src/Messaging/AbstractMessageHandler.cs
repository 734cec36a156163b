/*
 * Base class for handlers that each accept exactly one message type. The constructor records that
 * type, CanHandle compares against it, and subclasses supply Handle. The Log property exposes a
 * logger named after the concrete subclass.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;

namespace BrataNia.Client.Sync.Messaging
{
    public abstract class AbstractMessageHandler : IMessageHandler
    {
        protected readonly MessageType messageTypeCanbeHandled;
        private readonly ILog _log;

        protected AbstractMessageHandler(MessageType messageType)
        {
            messageTypeCanbeHandled = messageType;
            // GetType gives the runtime subclass, so a handler built as
            // InstanceDeleteMessageHandler logs under that name, not under this base class.
            _log = LogManager.GetLogger(GetType().Name);
        }

        protected ILog Log
        {
            get { return _log; }
        }


        public bool CanHandle(MessageType messageType)
        {
            return messageTypeCanbeHandled == messageType;
        }

        public abstract void Handle(Message message);
    }
}
