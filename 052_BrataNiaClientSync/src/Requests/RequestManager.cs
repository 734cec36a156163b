/*
 * Base for request managers that poll a request repository on a timer. Collect starts a one-second
 * repeating timer. Each tick moves pending requests from the repository into the subclass's queue
 * and, while the manager is not stopped, raises a received event for each one. Stored requests are
 * deleted when a DeleteRequestEvent arrives; the constructor subscribes to that event and Dispose
 * removes the subscription.
 */
using System;
using System.Threading;
using System.Timers;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
    abstract class RequestManager : IRequestManager, IRegisteredObject
    {
        private readonly System.Timers.Timer _timer;
        /// <summary>
        /// Static, so it is shared by every manager: a tick is skipped while any manager, online or
        /// local, is still processing one.
        /// </summary>
        private static readonly object token = new object();
        private volatile bool _stop;
        private readonly ILog _log;

        protected abstract void RaiseRequestReceivedEvent(Request r);
        protected abstract IRequestQueue GetQueue();
        protected abstract IRequestRepository GetRepository();

        public static RequestManager GetOnlineRequestManager()
        {
            return OnlineRequestManager.GetInstance();
        }

        public static RequestManager GetLocalRequestManager()
        {
            return LocalRequestManager.GetInstance();
        }

        protected RequestManager()
        {
            _log = LogManager.GetLogger(GetType().Name);

            // Each instance subscribes, so one DeleteRequestEvent reaches the repository of every
            // manager created so far.
            DomainEvents.Subscribe<DeleteRequestEvent>(DeleteRequest);

            _timer = new System.Timers.Timer();
            _timer.AutoReset = true;
            _timer.Elapsed += GetRequests;
        }

        public IRequestManager Collect()
        {
            _timer.Interval = 1000;//1 seconds
            _timer.Start();
            _log.Info(GetType().Name + " start collecting requests.");
            return this;
        }

        public void Dispose()
        {
            Dispose(true);
        }

        private bool _disposed;
        protected virtual void Dispose(bool disposing)
        {
            // Guards against unsubscribing twice when Dispose is called again.
            if(_disposed)
            {
                return;
            }

            DomainEvents.Unsubscribe<DeleteRequestEvent>(DeleteRequest);

            _disposed = true;
        }

        public void Stop()
        {
            Log.Debug(GetType().Name + " stop collecting request. ");
            // The flag ends the dequeue loop of a tick already in progress. Requests left in the
            // queue wait until Start clears the flag.
            _stop = true;
            _timer.Stop();
        }

        public void Start()
        {
            Log.Debug(GetType().Name + " start collecting request. ");
            _stop = false;
            _timer.Start();
        }

        protected ILog Log { get { return _log; } }

        private void DeleteRequest(DeleteRequestEvent e)
        {
            _log.Debug("delete request " + e.RequestId);
            var repository = GetRepository();
            repository.Delete(e.RequestId);
        }

        private void GetRequests(object sender, ElapsedEventArgs e)
        {
            // Elapsed fires on thread-pool threads even while an earlier tick is still running, so
            // overlapping ticks return at once instead of waiting.
            if (!Monitor.TryEnter(token))
            {
                return;
            }

            try
            {
                var queue = GetQueue();
                var repository = GetRepository();
                
                foreach (Request request in repository.GetPendingRequests())
                {
                    _log.Debug("new request found " + request.Header.RequestId);
                    queue.Enqueue(request);
                }

                // Stop is checked before each dequeue, so after it is called at most the event
                // already being raised completes.
                while (queue.HasMoreInQueue() && Continue())
                {
                    var req = queue.Dequeue();
                    _log.Debug("raising request received event " + req.Header.RequestId);
                    RaiseRequestReceivedEvent(req);
                }
            }
            finally
            {
                Monitor.Exit(token);
            }

        }

        private  bool Continue()
        {
            return (!_stop);
        }

    }
}
