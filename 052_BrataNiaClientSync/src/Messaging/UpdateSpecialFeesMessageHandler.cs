/*
 * Refreshes the firm's special fees. On a special-fee message, Handle queries the server for
 * special fees as JSON and hands the raw JSON text to the timesheet repository. The message is
 * checked only for null and type, and none of its fields shape the query.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using System;


namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// Message handler for special fees message
    /// </summary>
    class UpdateSpecialFeesMessageHandler : IMessageHandler
    {
        private ITimesheetRepository _repo;

        private ILog _log;

        public UpdateSpecialFeesMessageHandler()
            : this(null)
        {
        }

        public UpdateSpecialFeesMessageHandler(ITimesheetRepository repo)
        {
            // Without an injected repository, a file-based timesheet repository is created
            // directly rather than taken from the object builder.
            _repo = repo ?? new FileTimesheetRepository();

            _log = LogManager.GetLogger("UpdateSpecialFeesMessageHandler");
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.SpecialFee;
        }

        public void Handle(Message message)
        {
            if (message == null)
            {
                throw new ArgumentNullException(nameof(message));
            }
            if (!CanHandle(message.MessageType))
            {
                throw new InvalidOperationException("UpdateSpecialFeesMessageHandler can not handle " + message.MessageType);
            }

            _log.Debug("Start querying special fees.");
            var proxy = new ProxyFactory().CreateQueryServiceProxy();
            // No record id is passed, unlike the mailing and recurring matter handlers, which pass
            // RecordId.
            SyncData data = proxy.QueryData(Configuration.ContextManager.CurrentContext.Token, SyncDataType.SpecialFee, null);
            _log.Debug("Finished querying special fees.");
            // The result must be JsonSyncData, or this cast throws InvalidCastException.
            var jsonData = ((JsonSyncData)data).JsonContent;

            // Null or empty JSON is logged as an error and Handle returns without touching the
            // saved fees.
            if (string.IsNullOrEmpty(jsonData))
            {
                _log.Error("Could not find any special fees for this firm.");
                return;
            }

            _repo.SaveSpecialFees(jsonData);
        }
    }
}
