/*
 * Singleton request manager for the online request folder. The base polling loop reads pending
 * requests from its file repository, queues them and raises a RequestReceivedEvent for each one.
 */
using System;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Requests
{
    class OnlineRequestManager : RequestManager
    {
        private readonly IRequestRepository _onlineRequestRepo;
        private readonly IRequestQueue _onlineRequestQueue;
        /// <summary>
        /// The instance is built on the first GetInstance call, reading the request folder from the
        /// context current at that moment. Every later call returns the same manager.
        /// </summary>
        private static readonly Lazy<OnlineRequestManager> instance = new Lazy<OnlineRequestManager>(
            () => new OnlineRequestManager());

        private OnlineRequestManager()
        {
            string onlineRequestFolder = ContextManager.CurrentContext.Storage.RequestFolder;
            _onlineRequestRepo = new FileRequestRepository(onlineRequestFolder, null);
            _onlineRequestQueue = new RequestQueue();
        }

        public static RequestManager GetInstance()
        {
            return instance.Value;
        }

        protected override void RaiseRequestReceivedEvent(Request r)
        {
            DomainEvents.RaiseEvent(new RequestReceivedEvent(r));
        }

        protected override IRequestQueue GetQueue()
        {
            return _onlineRequestQueue;
        }

        protected override IRequestRepository GetRepository()
        {
            return _onlineRequestRepo;
        }
    }
}
