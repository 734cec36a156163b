/*
 * Handles person messages. It queries the person record named by the message's RecordId from the
 * query service and saves a Person built from its XML. The repository is the injected one or a new
 * FilePersonRepository.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using System;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdatePersonMessageHandler: IMessageHandler
    {
        public UpdatePersonMessageHandler():this((IPersonRepository)null)
        {
        }

        public UpdatePersonMessageHandler(IPersonRepository personRepository)
        {
            PersonRepository = personRepository ?? new FilePersonRepository();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.Person;
        }

        public void Handle(Message message)
        {
            // A null message throws ArgumentNullException and a non-Person type throws
            // InvalidOperationException, both before the service call.
            if (message == null) throw new ArgumentNullException("message");
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("UpdatePersonMessageHandler can not handle " + message.MessageType);

            var xmlSyncData = new ProxyFactory().CreateQueryServiceProxy().QueryData(ContextManager.CurrentContext.Token, SyncDataType.Person, message.RecordId) as XmlSyncData;
            // "as" yields null when the service returns null or a type other than XmlSyncData;
            // then nothing is saved and Handle returns normally.
            if (xmlSyncData != null)
            {
                var person = new Person(xmlSyncData.GetXml());
                PersonRepository.Save(person);
            }
        }

        private IPersonRepository PersonRepository { get; set; }
    }
}
