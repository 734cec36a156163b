/*
 * Applies a card list update: the message XML is parsed into a CardListEntry, saved through the
 * card repository (which also raises a change notification), and then used to update the matter
 * description in the matter list repository.
 */
using System;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Messaging
{
    internal class CardListEntryMessageHandler : IMessageHandler
    {
        /// <summary>
        /// Passing nulls makes the other constructor fall back to the file-based repositories.
        /// </summary>
        public CardListEntryMessageHandler() : this(null, null) { }

        readonly ILog _log = log4net.LogManager.GetLogger("CardListEntryMessageHandler");
        private readonly IMatterListRepository _matterListRepo;

        public CardListEntryMessageHandler(ICardRepository cardRepository, IMatterListRepository matterListRepo)
        {
            Repository = cardRepository ?? new FileCardRepository();
            _matterListRepo = matterListRepo ?? new FileMatterListRepository();
        }

        public bool CanHandle(MessageType messageType) { return messageType == MessageType.CardListUpdate; }

        public void Handle(Message message)
        {
            if (message == null)
                throw new ArgumentNullException("message");

            // Only CardListUpdate messages are accepted; any other type is rejected before the XML
            // is parsed.
            if (!CanHandle(message.MessageType))
                throw new InvalidOperationException("CardListEntryMessageHandler can not handle " + message.MessageType);

            var cardEntries = new CardListEntry(XElement.Parse(message.MessageXml));

            // The card entry is saved before the matter description is updated, so if saving
            // throws, the matter list is left unchanged.
            Repository.SaveCardListEntryAndFireChangeNotification(cardEntries);
            _log.Info("Update Matter Description " + cardEntries.ShortName);
            _matterListRepo.UpdateMatterDescription(cardEntries);
        }

        ICardRepository Repository { get; set; }
    }
}
