/*
 * Handles a mailing message by querying the server for the matter communication named by RecordId.
 * It builds a Mailing from the returned XML and saves it through the mailing repository, which
 * defaults to the file-based one.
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
    class MailingMessageHandler : AbstractMessageHandler
    {
        private readonly IMailingRepository _mailingRepository;
        public MailingMessageHandler()
            : this(null)
        {
        }
        public MailingMessageHandler(IMailingRepository mailingRepository)
            : base(MessageType.Mailing)
        {
            _mailingRepository = mailingRepository ?? new FileMailingRepository();
        }
        public override void Handle(Message message)
        {
            if (message == null)
            {
                throw new ArgumentNullException(nameof(message));
            }
            // Handle rejects any other message type itself, even when a dispatcher has already
            // called CanHandle.
            if (!CanHandle(message.MessageType))
            {
                throw new InvalidOperationException("Mailing can not handle " + message.MessageType);
            }

            var proxy = new ProxyFactory().CreateQueryServiceProxy();
            // The current context token authenticates the query. The result is cast to
            // XmlSyncData, so any other SyncData subtype throws InvalidCastException.
            var data = (XmlSyncData)proxy.QueryData(Configuration.ContextManager.CurrentContext.Token, SyncDataType.MatterCommunication, message.RecordId);
            var mailing = new Mailing(data.GetXml());
            _mailingRepository.Save(mailing, true);
        }
    }
}
