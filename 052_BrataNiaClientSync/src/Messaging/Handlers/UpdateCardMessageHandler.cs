/*
 * Handles card messages, which carry only a record id. It fetches the full card record from the
 * query service, saves the card, and then downloads any person listed on the card that the local
 * person repository doesn't yet hold. The card is saved before any person is fetched. Both
 * repositories can be injected and otherwise default to file-based ones.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using System;
using System.Collections.Generic;
using System.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateCardMessageHandler: IMessageHandler
    {
        public UpdateCardMessageHandler():this((ICardRepository)null,(IPersonRepository)null)
        {
        }

        public UpdateCardMessageHandler(ICardRepository cardRepository, IPersonRepository personRepository)
        {
            CardRepository = cardRepository ?? new FileCardRepository();
            PersonRepository = personRepository ?? new FilePersonRepository();
        }

        private ICardRepository CardRepository { get; set; }
        private IPersonRepository PersonRepository { get; set; }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.Card;
        }

        public void Handle(Message message)
        {
            if(message==null) throw new ArgumentNullException("message");
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("UpdateCardMessageHandler can not handle " + message.MessageType);

            // The card XML is not in the message; it is queried by RecordId using the current
            // context's token.
            var cardRecord = new ProxyFactory().CreateQueryServiceProxy().QueryData(ContextManager.CurrentContext.Token,
                SyncDataType.Card, message.RecordId) as XmlSyncData;
            var card = new Card(cardRecord.GetXml());

            var persons = card.CardPersonIdList.ToList();
            CardRepository.Save(card:card);
            DownloadPersonsIfMissing(persons);
        }

        /// <summary>
        /// An empty list returns at once. Otherwise each id costs one FindByGlobalId lookup and,
        /// only when that returns null, one service query and save.
        /// </summary>
        private void DownloadPersonsIfMissing(IEnumerable<Guid> persons)
        {
            var cardPersonList = persons.ToList();
            if (!cardPersonList.Any()) return;

            ILog log = LogManager.GetLogger("UpdateCardMessageHandler");
            foreach (var personGlobalId in cardPersonList)
            {
                if (PersonRepository.FindByGlobalId(personGlobalId) == null)
                {
                    log.Debug("donwloading person " + personGlobalId);
                    DownLoadPersonRecord(personGlobalId);
                }
            }
        }

        /// <summary>
        /// Queries one person record by global id with the current context's token, builds a Person
        /// from its XML and saves it.
        /// </summary>
        private void DownLoadPersonRecord(Guid personId)
        {
            XmlSyncData personRecord = new ProxyFactory().CreateQueryServiceProxy().QueryData(
                   ContextManager.CurrentContext.Token,
                   SyncDataType.Person, personId) as XmlSyncData;

            var person = new Person(personRecord.GetXml());
            PersonRepository.Save(person);
        }
    }
}
