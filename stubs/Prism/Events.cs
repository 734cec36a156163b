// Stand-in for Prism.Core's Prism.Events (event aggregator, PubSubEvent): only the members the parts call.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Prism.Events
{
    public enum ThreadOption
    {
        PublisherThread,
        UIThread,
        BackgroundThread
    }

    public interface IEventAggregator
    {
        TEventType GetEvent<TEventType>() where TEventType : EventBase, new();
    }

    /// <summary>One instance of each event type; events remember the context they were created on for UIThread subscribers.</summary>
    public class EventAggregator : IEventAggregator
    {
        private readonly Dictionary<Type, EventBase> _events = new Dictionary<Type, EventBase>();
        private readonly SynchronizationContext _syncContext = SynchronizationContext.Current;

        public TEventType GetEvent<TEventType>() where TEventType : EventBase, new()
        {
            lock (_events)
            {
                if (!_events.TryGetValue(typeof(TEventType), out EventBase existing))
                {
                    existing = new TEventType { SynchronizationContext = _syncContext };
                    _events[typeof(TEventType)] = existing;
                }
                return (TEventType)existing;
            }
        }
    }

    public class SubscriptionToken
    {
    }

    public abstract class EventBase
    {
        private readonly List<(SubscriptionToken Token, Delegate Action, Action<object> Invoke, ThreadOption Option)> _subscriptions =
            new List<(SubscriptionToken, Delegate, Action<object>, ThreadOption)>();

        public SynchronizationContext SynchronizationContext { get; set; }

        protected SubscriptionToken InternalSubscribe(Delegate action, Action<object> invoke, ThreadOption threadOption)
        {
            var token = new SubscriptionToken();
            lock (_subscriptions) _subscriptions.Add((token, action, invoke, threadOption));
            return token;
        }

        protected void InternalPublish(object payload)
        {
            List<(SubscriptionToken Token, Delegate Action, Action<object> Invoke, ThreadOption Option)> current;
            lock (_subscriptions) current = _subscriptions.ToList();
            foreach (var subscription in current)
            {
                var invoke = subscription.Invoke;
                switch (subscription.Option)
                {
                    case ThreadOption.UIThread when SynchronizationContext != null:
                        SynchronizationContext.Post(_ => invoke(payload), null);
                        break;
                    case ThreadOption.BackgroundThread:
                        Task.Run(() => invoke(payload));
                        break;
                    default:
                        invoke(payload);
                        break;
                }
            }
        }

        public void Unsubscribe(SubscriptionToken token)
        {
            lock (_subscriptions) _subscriptions.RemoveAll(s => s.Token == token);
        }

        protected void InternalUnsubscribe(Delegate action)
        {
            lock (_subscriptions) _subscriptions.RemoveAll(s => Equals(s.Action, action));
        }

        protected bool InternalContains(Delegate action)
        {
            lock (_subscriptions) return _subscriptions.Any(s => Equals(s.Action, action));
        }
    }

    public class PubSubEvent : EventBase
    {
        public SubscriptionToken Subscribe(Action action) => Subscribe(action, ThreadOption.PublisherThread);

        public SubscriptionToken Subscribe(Action action, ThreadOption threadOption) => InternalSubscribe(action, _ => action(), threadOption);

        public void Publish() => InternalPublish(null);

        public void Unsubscribe(Action subscriber) => InternalUnsubscribe(subscriber);
    }

    public class PubSubEvent<TPayload> : EventBase
    {
        public SubscriptionToken Subscribe(Action<TPayload> action) => Subscribe(action, ThreadOption.PublisherThread);

        public SubscriptionToken Subscribe(Action<TPayload> action, ThreadOption threadOption) => InternalSubscribe(action, p => action((TPayload)p), threadOption);

        public void Publish(TPayload payload) => InternalPublish(payload);

        public void Unsubscribe(Action<TPayload> subscriber) => InternalUnsubscribe(subscriber);

        public bool Contains(Action<TPayload> subscriber) => InternalContains(subscriber);
    }
}
