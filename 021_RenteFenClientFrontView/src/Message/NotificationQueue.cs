/*
 * Process-wide store of in-progress action messages that decides whether sync still counts as
 * running. Handlers reach one shared instance through Create. It ignores repeat MessageIds,
 * removes entries by MessageId and reports whether it is empty. A thread-pool timer prunes entries
 * older than twenty minutes, and the instance registers itself for ClearMessagesEvent so that
 * raising that event empties it. Every list access happens under one static lock because the timer
 * callback runs concurrently with callers.
 */
using NLog;
using RenteFen.Client.FrontView.Events;
using RenteFen.Client.FrontView.Util;
using RenteFen.Client.IPC.Message;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace RenteFen.Client.FrontView.Message
{
    class NotificationQueue : INotificationQueue, IDomainEventHandler
    {
        private static readonly Lazy<INotificationQueue> _instance
                = new Lazy<INotificationQueue>( () => new NotificationQueue() );

        private readonly Timer _ttlTimer;

        private static readonly object SyncRoot = new object();

        private readonly List<ActionMessage> _actionMessages;

        private readonly Logger _log;

        public static INotificationQueue Create()
        {
            return _instance.Value;
        }

        private NotificationQueue()
        {
            // The first prune runs 60 seconds after creation, then every 20 minutes. Holding the
            // timer in a field keeps it referenced.
            _ttlTimer = new Timer(RemoveNotificationIfTTLExpired, null, TimeSpan.FromSeconds(60), TimeSpan.FromMinutes(20));
            _log = LogManager.GetLogger(nameof(NotificationQueue));
            _actionMessages = new List<ActionMessage>();

            // Subscription happens on the first Create call. Before that call, a raised
            // ClearMessagesEvent reaches no queue.
            DomainEvents.RegisterHandler(this);
        }

        public void Add(ActionMessage message)
        {
            try
            {
                if (LogSettings.GetInstance().Mode == LogMode.Verbose)
                {
                    _log.Info("add message ID={0} Type= {1} ", message.MessageId, message.Status);
                }
                lock (SyncRoot)
                {
                    // Only InProgress messages are stored. A later message with an existing
                    // MessageId is dropped, so the first arrival's ActionTime is the one kept.
                    if (message.Status == ActionStatus.InProgress)
                    {
                        var existing = _actionMessages.FirstOrDefault(m => m.MessageId == message.MessageId);
                        if (existing == null)
                        {
                            _actionMessages.Add(message);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                _log.Error(err);
            }
        }

        public void Remove(ActionMessage message)
        {
            try
            {
                lock (SyncRoot)
                {
                    if (LogSettings.GetInstance().Mode == LogMode.Verbose)
                    {
                        _log.Info("remove message ID={0} Type= {1} ", message.MessageId, message.Status);
                    }
                    // Lookup is by MessageId, so a completion message removes the stored entry
                    // even when it is a different object. Unknown ids are ignored.
                    var existing = _actionMessages.FirstOrDefault(m => m.MessageId == message.MessageId);
                    if (existing != null)
                    {
                        _actionMessages.Remove(existing);
                    }
                }
            }
            catch (Exception err)
            {
                _log.Error(err);
            }
        }

        public bool IsEmpty()
        {
            lock (SyncRoot)
            {
                return _actionMessages.Count == 0;
            }
        }

        private void RemoveNotificationIfTTLExpired(object state)
        {
            try
            {
                var ttlExpired = new List<ActionMessage>();
                var now = DateTime.Now;
                lock (SyncRoot)
                {
                    foreach (var action in _actionMessages)
                    {
                        // Age is measured from ActionTime. An action stamped 10:00 is pruned by a
                        // tick at 10:21 but survives one at 10:19.
                        if (now - action.ActionTime > TimeSpan.FromMinutes(20))
                        {
                            ttlExpired.Add(action);
                        }
                    }

                    // Expired entries are collected first and removed afterwards, because removing
                    // from a List inside its own foreach would throw.
                    if (ttlExpired.Count > 0)
                    {
                        foreach (var action in ttlExpired)
                        {
                            _actionMessages.Remove(action);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                _log.Error(err);
            }
        }

        public void Clear()
        {
            lock(SyncRoot)
            {
                _actionMessages.RemoveAll(m => true);
            }
        }

        public bool CanHandle<T>(T @event) where T : DomainEvent
        {
            return @event is ClearMessagesEvent;
        }

        public void Handle<T>(T @event) where T : DomainEvent
        {
            if ( @event is ClearMessagesEvent )
            {
                Clear();
            }
        }
    }
}
