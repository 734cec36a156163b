/*
 * Handles document messages. It fetches the document record named by the message's RecordId from
 * the query service, logs the update and saves a Document built from the returned XML. The
 * repository is the one injected or a new FileDocumentRepository.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using System;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateDocumentMessageHandler: IMessageHandler
    {
        public UpdateDocumentMessageHandler():this((IDocumentRepository)null)
        {
        }

        public UpdateDocumentMessageHandler(IDocumentRepository documentRepository)
        {
            DocumentRepository = documentRepository ?? new FileDocumentRepository();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.Document;
        }

        public void Handle(Message message)
        {
            // A null message throws ArgumentNullException and a non-Document type throws
            // InvalidOperationException, both before any service call.
            if (message == null) throw new ArgumentNullException("message");
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("UpdateDocumentMessageHandler can not handle " + message.MessageType);

            // The message carries only the id; the XML comes from the query service, called with
            // the current context's token.
            var documentRecord = new ProxyFactory().CreateQueryServiceProxy().QueryData(ContextManager.CurrentContext.Token,
                SyncDataType.Document, message.RecordId) as XmlSyncData;

            ILog log = LogManager.GetLogger("UpdateDocumentMessageHandler");
            log.Info("handle updated document ");
            DocumentRepository.Save(new Document(documentRecord.GetXml()));
        }

        private IDocumentRepository DocumentRepository { get; set; }
    }
}
