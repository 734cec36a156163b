/*
 * Singleton request manager for requests stored in the local request folder. It gives the base
 * polling loop its own file repository and queue, and announces each dequeued request as a
 * LocalRequestReceivedEvent.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
    class LocalRequestManager : RequestManager
    {
        private readonly IRequestRepository _localRequestRepo;
        private readonly IRequestQueue _localRequestQueue;

        /// <summary>
        /// Lazy builds the single instance on the first GetInstance call, so the storage context
        /// must already be set by then; every later call returns that same manager.
        /// </summary>
        private static readonly Lazy<LocalRequestManager> instance = new Lazy<LocalRequestManager>(
            () => new LocalRequestManager());

        private LocalRequestManager()
        {
            string localRequestFolder = ContextManager.CurrentContext.Storage.LocalRequestFolder;
            _localRequestRepo = new FileRequestRepository(localRequestFolder, null);
            _localRequestQueue = new RequestQueue();
        }

        public static RequestManager GetInstance()
        {
            return instance.Value;
        }

        protected override void RaiseRequestReceivedEvent(Request r)
        {
            DomainEvents.RaiseEvent(new LocalRequestReceivedEvent(r));
        }

        protected override IRequestQueue GetQueue()
        {
            return _localRequestQueue;
        }

        protected override IRequestRepository GetRepository()
        {
            return _localRequestRepo;
        }
    }
}
