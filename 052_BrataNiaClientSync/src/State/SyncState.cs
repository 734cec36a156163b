/*
 * The base class for the client sync states. Its constructor subscribes to remote and local
 * request events; both handlers ask the subclass's CanHandleRequest, answer refused requests with
 * a Rejected response and a DeleteRequestEvent, and pass the rest to HandleRequest. Sync runs the
 * shared tasks list in order under a static lock and returns at once if a Sync is already running
 * in any instance. Dispose unsubscribes once and sets a flag that also ends a running Sync before
 * its next task.
 */
using System;
using System.Collections.Generic;
using log4net;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.Responses;
using BrataNia.Client.Sync.Tasks;

namespace BrataNia.Client.Sync.State
{
    public abstract class SyncState : IDisposable
    {
        /// <summary>
        /// Static, so the lock is shared across all state instances: two states never run Sync at
        /// the same time.
        /// </summary>
        private static readonly object syncLocker = new object();
        /// <summary>
        /// An int so that Interlocked.Exchange can set it; 1 means disposed.
        /// </summary>
        private int _disposed;
        public abstract SyncState StopPolling();
        protected abstract void HandleRequest(Request request);
        protected abstract bool CanHandleRequest(Request request);
        /// <summary>
        /// Filled by subclasses (OnlineState fills it in its constructor) and walked by Sync.
        /// </summary>
        protected readonly List<ISyncTask> tasks = new List<ISyncTask>();

        protected SyncState(IResponseManager responseManager)
        {
            // A null responseManager falls back to a FileResponseManager.
            ResponseManager = responseManager ?? new FileResponseManager();
            DomainEvents.Subscribe<RequestReceivedEvent>(OnRequestReceived);
            DomainEvents.Subscribe<LocalRequestReceivedEvent>(OnReceiveLocalRequest);
            // The logger is named after the runtime type, e.g. "OfflineState".
            Log = LogManager.GetLogger(GetType().Name);
        }

        public virtual SyncState StartPolling()
        {
            return this;
        }

        protected ILog Log { get; private set; }

        /// <summary>
        /// A request this state refuses is answered Rejected, echoing its action and id, and then
        /// deleted, so HandleRequest only ever sees requests that CanHandleRequest accepted.
        /// </summary>
        protected virtual void OnRequestReceived(RequestReceivedEvent e)
        {
            var request = e.ReceivedRequest;
            if (!CanHandleRequest(request))
            {
                ResponseManager.Send(new Response
                {
                    Action = request.Header.Action,
                    Request = request,
                    RequestId = request.Header.RequestId,
                    ResponseDate = DateTime.Now,
                    Result = RequestActionResult.Rejected
                });
                DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
                return;
            }
            HandleRequest(request);
        }

        /// <summary>
        /// Local requests follow exactly the same accept-or-reject path as remote ones.
        /// </summary>
        protected virtual void OnReceiveLocalRequest(LocalRequestReceivedEvent e)
        {
            var request = e.ReceivedRequest;
            if (!CanHandleRequest(request))
            {
                ResponseManager.Send(new Response
                {
                    Action = request.Header.Action,
                    Request = request,
                    RequestId = request.Header.RequestId,
                    ResponseDate = DateTime.Now,
                    Result = RequestActionResult.Rejected
                });
                DomainEvents.RaiseEvent(new DeleteRequestEvent(request.Header.RequestId));
                return;
            }
            HandleRequest(request);
        }

        public void Sync()
        {
            // TryEnter does not wait: if another Sync holds the lock, this call does nothing.
            if (!System.Threading.Monitor.TryEnter(syncLocker))
            {
                return;
            }
            try
            {
                foreach (ISyncTask task in tasks)
                {
                    try
                    {
                        // Disposal is checked before each task. Returning here still passes
                        // through the finally block, which releases the lock.
                        if (_disposed == 1) return;
                        // Each task's exception is logged on its own and the loop goes on to the
                        // next task.
                        task.DoSync();
                    }
                    catch (Exception e)
                    {
                        LogManager.GetLogger("SyncState").Error(e);
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(syncLocker);
            }
        }

        protected IResponseManager ResponseManager { get; private set; }

        public void Dispose()
        {
            // SuppressFinalize keeps the finalizer from running Dispose a second time after an
            // explicit Dispose.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            try
            {
                // The log line is written on every call, even when the instance is already
                // disposed.
                Log.Info("disposing " + GetType().Name);
                if (_disposed == 1) return;
                DomainEvents.Unsubscribe<RequestReceivedEvent>(OnRequestReceived);
                DomainEvents.Unsubscribe<LocalRequestReceivedEvent>(OnReceiveLocalRequest);
                // The flag is set only after both unsubscriptions succeed; if one throws, the
                // exception is logged and the flag stays 0.
                System.Threading.Interlocked.Exchange(ref _disposed, 1);
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        ~SyncState()
        {
            // Dispose is virtual, so the finalizer also runs the subclass's cleanup.
            Dispose(false);
        }
    }
}
