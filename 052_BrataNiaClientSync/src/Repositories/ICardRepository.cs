/*
 * Card storage with a change queue: GetFromChangeQueue returns a pending card, which the caller
 * then removes or poisons. It also saves and merges card lists and entries, and one entry save
 * also fires a change notification.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ICardRepository : IRepository
    {
        void Save(Card card);
        Card GetFromChangeQueue();
        void RemoveFromChangeQueue(Card card);
        /// <summary>
        /// Poisons a card by Guid, whereas RemoveFromChangeQueue takes the whole Card.
        /// </summary>
        void MoveToPoisonQueue(Guid cardGuid);
        void SaveCardList(CardList cardList);
        void MergeCardList(CardList cardList);
        void SaveCardListEntry(CardListEntry cardListEntry);
        void SaveCardListEntryAndFireChangeNotification(CardListEntry cardListEntry);
        Card Find(Guid cardGuid);
        CardPersonList FindCardPersonList(Guid cardGuid);
        void SaveCardListEntries(List<CardListEntry> cardListEntries);
    }
}
