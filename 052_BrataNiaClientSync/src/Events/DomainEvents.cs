/*
 * Implements a process-wide publish/subscribe hub: callers register typed Action handlers, and
 * raising an event calls every registered handler whose delegate type matches the event's static
 * type argument. RaiseEvent runs handlers on the caller's thread, while RaiseEventAsync queues the
 * same dispatch on a task. A handler that throws is logged and the remaining handlers still run.
 * The class also tracks network availability and turns system network changes into
 * NetworkAvailableEvent or NetworkUnavailableEvent.
 */
using System.Net.NetworkInformation;
using log4net;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BrataNia.Client.Sync.Events
{
    public static class DomainEvents
    {
        /// <summary>
        /// Plain List guarded by a lock on itself; handlers run outside the lock on a copy taken
        /// under it.
        /// </summary>
        private static readonly List<Delegate> actions = new List<Delegate>();
        private static readonly ILog log = LogManager.GetLogger("DomainEvents");
        /// <summary>
        /// Public, writable, and updated from the network-change callback thread. Its first value
        /// comes from the static constructor.
        /// </summary>
        public static bool isNetworkAvailable;

        /// <summary>
        /// Runs on first use of DomainEvents. It takes the current availability as the starting
        /// value and then hooks system notifications, so later changes both update the flag and
        /// raise an event.
        /// </summary>
        static DomainEvents()
        {
            isNetworkAvailable = NetworkInterface.GetIsNetworkAvailable();
            NetworkChange.NetworkAvailabilityChanged += OnNetworkAvailabilityChanged;
        }

        private static void OnNetworkAvailabilityChanged(object sender, NetworkAvailabilityEventArgs e)
        {
            isNetworkAvailable = e.IsAvailable;
            // The event is raised synchronously on whichever thread delivered the system
            // notification.
            if (e.IsAvailable)
                RaiseEvent(new NetworkAvailableEvent());
            else
                RaiseEvent(new NetworkUnavailableEvent());
        }

        public static void RaiseEvent<T>(T e) where T : IDomainEvent
        {
            log.Debug("raise event " + typeof(T));
            RaiseEventForAction(e);
        }

        /// <summary>
        /// Queues the dispatch and returns immediately. It does not write the debug line that
        /// RaiseEvent writes, and handler exceptions are still caught and logged inside the
        /// dispatch.
        /// </summary>
        public static void RaiseEventAsync<T>(T e) where T : IDomainEvent
        {
            Task.Factory.StartNew(() => RaiseEventForAction(e));
        }

        /// <summary>
        /// Handlers are matched on the compile-time type argument, not on the runtime type of e. An
        /// event raised through a variable of a base or interface type reaches only the handlers
        /// registered for that type.
        /// </summary>
        private static void RaiseEventForAction<TEvent>(TEvent e) where TEvent: IDomainEvent
        {
            //loop over a copy of the list to get round the actions list being updated by unsubscribe (e.g. of single-shot actions) while we enumerate
            Delegate[] snapshot;
            lock (actions) snapshot = actions.ToArray();
            foreach (var action in snapshot)
            {
                if (action is Action<TEvent>)
                {
                    try
                    {
                        (action as Action<TEvent>)(e);
                    }
                    catch (Exception ex)
                    {
                        // The exception is swallowed, so one failing handler does not stop later
                        // handlers or reach the caller.
                        log.Error(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Duplicates are allowed. Subscribing the same method twice makes it run twice per event.
        /// </summary>
        public static void Subscribe<T>(Action<T> action) where T : IDomainEvent
        {
            lock (actions) actions.Add(action);
        }

        /// <summary>
        /// Compares by method and target instead of delegate equality, so a fresh delegate for the
        /// same instance method still matches. Only one entry is removed; with duplicates, the last
        /// match found in the loop goes. An unknown handler is ignored.
        /// </summary>
        public static void Unsubscribe<T>(Action<T> action) where T : IDomainEvent
        {
            lock (actions)
            {
                Delegate actionToRemove = null;
                foreach (var a in actions)
                    if (a.Method == action.Method && a.Target == action.Target)
                    {
                        actionToRemove = a;
                    }
                if (actionToRemove != null) actions.Remove(actionToRemove);
            }
        }

        public static int NumberOfRegisteredActions()
        {
            lock (actions) return actions.Count;
        }
    }
}
