/*
 * An offline sync state: it stops both polling managers when it is created and accepts only
 * requests that one of its handlers can take, so the base class rejects all others. The default
 * handlers cover reconfiguration, list additions and removals, local precedent changes and a
 * service restart. A non-null handler array replaces that list entirely, so an empty array makes
 * every request rejected. Each accepted request goes to every matching handler in list order.
 */
using System.Collections.Generic;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;

namespace BrataNia.Client.Sync.State
{
    internal class OfflineState : SyncState
    {
        private bool _disposed;
        private readonly List<RequestHandler> _handlers;

        public OfflineState() : this(null, null)
        {
        }

        public OfflineState(IResponseManager responseManager, params RequestHandler[] handlers) : base(responseManager)
        {
            // Only null selects the defaults. An empty array is copied as an empty list.
            if(handlers!=null)
                _handlers = new List<RequestHandler>(handlers);
            else
            {
                _handlers = new List<RequestHandler>();
                _handlers.Add(new ReconfigRequestHandler());
                _handlers.Add(new AddToCustomPrecedentListRequestHandler());
                _handlers.Add(new AddToMatterListRequestHandler());
                _handlers.Add(new AddToDocListRequestHandler());
                _handlers.Add(new AddToAppointmentListRequestHandler());
                _handlers.Add(new AddToTaskListRequestHandler());

                _handlers.Add(new RemoveFromMatterDocListRequestHandler());
                _handlers.Add(new AddToCardListRequestHandler());
                _handlers.Add(new AddToPersonListRequestHandler());
                _handlers.Add(new AddSearchToDocListRequestHandler());

                _handlers.Add(new AddToLocalPrecedentChangeListRequestHandler());
                _handlers.Add(new RestartSyncServiceRequestHandler());
            }
            // Polling is stopped in the constructor, after the base constructor has already
            // subscribed this instance to request events.
            StopPolling();
        }

        protected override bool CanHandleRequest(Request request)
        {
            // Find returns the first match or null, so this only asks whether any handler accepts
            // the request.
            return _handlers.Find(h => h.CanHandle(request)) != null;
        }

        public override SyncState StopPolling()
        {
            // The managers are fetched through a new factory on each call instead of being kept in
            // fields, so this stops whatever instances the factory returns.
            new PollingManagerFactory().GetLongPollingManager().Stop();
            new PollingManagerFactory().GetRegularPollingManager().Stop();

            return this;
        }

        public override string ToString()
        {
            return "OfflineState";
        }

        protected override void HandleRequest(Request request)
        {
            if (_disposed)
            {
                Log.Warn("Disposed but still received requests");
                return;
            }
            // No break: a request that several handlers accept is handled by each of them, in list
            // order.
            foreach (var h in _handlers)
            {
                if (h.CanHandle(request))
                {
                    h.Handle(request);
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            // These unsubscriptions run only once, guarded by this class's own flag. The base
            // Dispose still runs afterwards with its separate flag.
            if (!_disposed)
            {
                DomainEvents.Unsubscribe<RequestReceivedEvent>(OnRequestReceived);
                DomainEvents.Unsubscribe<LocalRequestReceivedEvent>(OnReceiveLocalRequest);
                _disposed = true;
            }
            base.Dispose(disposing);
        }
    }
}
