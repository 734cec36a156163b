/*
 * Handles UpdateSearch sync messages. It queries the sync service for the record named in the
 * message and parses the returned XML into a SearchOrder. It then adds the order to the matter's
 * document list with a change notification, and saves it. A null message is logged and ignored,
 * and any failure while querying, parsing or saving is logged instead of being passed to the
 * caller.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Messaging
{
    internal class UpdateSearchMessageHandler : IMessageHandler
    {
        private readonly IMatterRepository _matterRepository;
        private readonly ISearchRepository _searchRepository;
        private readonly ISyncQueryService _queryService;

        // just to let ninject to resolve dependency;
        public UpdateSearchMessageHandler()
            : this(null, null, null)
        {

        }

        public UpdateSearchMessageHandler(IMatterRepository matterRepository,
            ISearchRepository searchRepository, ISyncQueryService queryService)
        {
            _matterRepository = matterRepository ?? new FileMatterRepository();
            _searchRepository = searchRepository ?? new FileSearchRepository();
            _queryService = queryService ?? new SyncQueryService();
        }

        /// <summary>
        /// The class implements IMessageHandler directly instead of extending
        /// AbstractMessageHandler, so it declares its own message type here.
        /// </summary>
        public bool CanHandle(MessageType messageType)
        {
            return (messageType == MessageType.UpdateSearch);
        }

        public void Handle(Message message)
        {
            if (message == null)
            {   
                LogManager.GetLogger("UpdateSearchMessageHandler").Error("message cannot be null");
                return;
            }

            try
            {
                IContext context = ContextManager.CurrentContext;
                var recordId = message.RecordId;
                // The cast expects XmlSyncData for this data type; any other result throws
                // InvalidCastException, which the catch below logs.
                var data = (XmlSyncData)_queryService.QueryData(context.Token, SyncDataType.UpdateSearch, recordId);

                XElement searchXml = XElement.Parse(data.SyncXml);

                var matterId = searchXml.Get<Guid>("MatterId");
                var order = new SearchOrder(searchXml);

                // The matter list is updated first, so if that step throws, the search order is
                // not saved.
                _matterRepository.AddToDocListAndFireChangeNotification(matterId, order);
                _searchRepository.SaveSearchOrder(order);
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("UpdateSearchMessageHandler").Error(ex);
            }
        }
    }
}
