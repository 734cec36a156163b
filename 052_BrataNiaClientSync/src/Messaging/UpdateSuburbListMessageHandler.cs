/*
 * Refreshes the local suburb list on a suburb-list message. After checking the message, Handle
 * downloads the whole list through the sync data service and saves it through the suburb
 * repository. No field of the message other than its type is used.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using System;


namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// Message handler for UpdateSuburbList message
    /// </summary>
    class UpdateSuburbListMessageHandler : IMessageHandler
    {
        private readonly ISyncDataService _dataService;

        private ISuburbRepository _repo;

        private ILog _log;

        public UpdateSuburbListMessageHandler()
            : this(null, null)
        {
        }

        public UpdateSuburbListMessageHandler(ISyncDataService dataService, ISuburbRepository repo)
        {
            // Null arguments fall back to the default sync data service and a file-based suburb
            // repository.
            _dataService = dataService ?? new SyncDataService();
            _repo = repo ?? new FileSuburbRepository();

            _log = LogManager.GetLogger("UpdateSuburbListMessageHandler");
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.SuburbList;
        }

        public void Handle(Message message)
        {
            if (message == null)
            {
                throw new ArgumentNullException(nameof(message));
            }
            // Other message types are rejected even on a direct call, because the handler always
            // fetches suburb data.
            if (!CanHandle(message.MessageType))
            {
                throw new InvalidOperationException("UpdateSuburbListMessageHandler can not handle " + message.MessageType);
            }

            // The current context token authenticates the download, which completes before
            // anything is saved.
            SuburbList suburbList = _dataService.GetSuburbList(ContextManager.CurrentContext.Token);

            _log.Debug("Downloaded suburb list file.");
            // The list is saved with true as the second argument, the same as the other repository
            // saves in these handlers.
            _repo.SaveSuburbList(suburbList, true);
        }
    }
}
