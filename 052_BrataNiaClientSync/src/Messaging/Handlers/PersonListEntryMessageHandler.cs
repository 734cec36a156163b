/*
 * Turns a person-list-entry sync message into a PersonListEntry built from the message's XML. It
 * passes that entry to a person repository, which saves it and fires a change notification. When
 * no repository is supplied, a FilePersonRepository is used.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class PersonListEntryMessageHandler: IMessageHandler
    {
        public PersonListEntryMessageHandler():this((IPersonRepository)null)
        {        
        }

        public PersonListEntryMessageHandler(IPersonRepository repository)
        {
            Repository = repository ?? new FilePersonRepository();
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.PersonListEntry;
        }

        public void Handle(Message message)
        {
            if (message == null) throw new ArgumentNullException("message");
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("PeresonListEntryMessageHandler can not handle " + message.MessageType);

            // XElement.Parse throws on null or malformed MessageXml, so such a message fails here
            // and nothing is saved.
            var xml = XElement.Parse(message.MessageXml);
            var person = new PersonListEntry(xml);
            Repository.SavePersonListEntryAndFireChangeNotification(
                person);
        }

        private IPersonRepository Repository { get; set; }
    }
}
