using AutomationCore.Domain;
using AutomationCore.Infrastructure.Interfaces;

namespace AutomationCore.Infrastructure.Services
{
    /// <summary>
    /// Holds payloads for sessions that have no live connection yet, until SignalRService flushes
    /// them. Each entry gets its own Guid so it can be removed individually once it has been sent.
    /// Every operation locks the same private object.
    /// </summary>
    public class MessageCacheManager : IMessageCacheManager
    {
        public void AddMessage(string sessionId, AutomationCorePayload payload)
        {
            lock (_lock)
            {
                _messages.Add(new MessageInfo()
                {
                    Payload = payload,
                    MessageId = Guid.NewGuid(),
                    SessionId = sessionId,
                });
            }
        }

        /// <summary>
        /// Returns a snapshot list, so the caller can call RemoveMessage while iterating it.
        /// Entries keep insertion order, so cached messages come out oldest first.
        /// </summary>
        public List<MessageInfo> GetMessages(string sessionId)
        {
            lock (_lock)
            {
                return _messages.Where(c => c.SessionId == sessionId).ToList();
            }
        }

        /// <summary>
        /// If the id is not found, nothing happens.
        /// </summary>
        public void RemoveMessage(Guid MessageId)
        {
            lock (_lock)
            {
                var message = _messages.Where(c => c.MessageId == MessageId).FirstOrDefault();
                if (message != null)
                {
                    _messages.Remove(message);
                }
            }
        }

        private List<MessageInfo> _messages = new List<MessageInfo>();

        private readonly object _lock = new object();
    }
}
