/*
 * Handles matter messages. It queries the full matter record named by the message's RecordId from
 * the query service, builds a Matter from its XML and saves it with the flag true. The repository
 * is the injected one or a new FileMatterRepository.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateMatterMessageHandler:IMessageHandler
    {
        public UpdateMatterMessageHandler():this((IMatterRepository)null)
        {            
        }

        public UpdateMatterMessageHandler(IMatterRepository matterRepository)
        {
            MatterRepository = matterRepository ?? new FileMatterRepository();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.Matter;
        }

        public void Handle(Message message)
        {
            // A null message throws ArgumentNullException and a non-Matter type throws
            // InvalidOperationException, both before the service is called.
            if (message==null) throw new ArgumentNullException("message");
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("UpdateMatterMessageHandler can not handle " + message.MessageType);

            // This is a direct cast rather than "as", so a result of any other type throws
            // InvalidCastException here instead of yielding null.
            var xmlSyncData = (XmlSyncData)new ProxyFactory().CreateQueryServiceProxy().QueryData(ContextManager.CurrentContext.Token,
                SyncDataType.Matter, message.RecordId);
            XElement matterRecord = xmlSyncData.GetXml();

            MatterRepository.Save(matter: new Matter(matterRecord),true);
        }

        private IMatterRepository MatterRepository { get; set; }
    }
}
