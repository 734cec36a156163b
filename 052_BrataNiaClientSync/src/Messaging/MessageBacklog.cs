/*
 * Runs an action on a message and, if the action fails, saves the message to a message store so it
 * can later be listed through GetMessages and removed with RemoveMessage.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging
{
    public class MessageBacklog : IMessageBacklog
    {
        private readonly IMessageStore _messageStore;

        public MessageBacklog()
            : this(null)
        {
        }

        private readonly ILog _log = log4net.LogManager.GetLogger("MessageBacklog");

        public MessageBacklog(IMessageStore messageStore)
        {
            // Without a store, a file system store on the current context's message folder is
            // used.
            _messageStore = messageStore ?? new FileSystemMessageStore(ContextManager.CurrentContext.Storage.MessageFolder);
        }

        public void BacklogIfActionFailed(Message message, Action<Message> action)
        {
            try
            {
                // The action runs on a task, but the caller blocks until it ends. An exception
                // from the action arrives wrapped in an AggregateException, the only kind caught,
                // which triggers the backlog save.
                var task = Task.Factory.StartNew(() => action(message));
                task.Wait();
            }
            catch (AggregateException e)
            {
                _log.Error(e);
                Backlog(message);
            }
        }

        private void Backlog(Message message)
        {
            _messageStore.Save(message);
            _log.Debug("first chance backlog message " + message.MessageType);
        }

        public void RemoveMessage(Message message)
        {
            if (message == null)
                return;

            _messageStore.Delete(message);
        }

        public IEnumerable<Message> GetMessages()
        {
            return _messageStore.FetchAll();
        }
    }
}
