/*
 * Replaces card-person list entries, given either a whole CardList or a plain list of its entries.
 */
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ICardPersonRepository : IRepository
    {
        void ReplaceCardPersonListEntries(Model.CardList cardList);
        void ReplaceCardPersonListEntries(List<Model.CardListEntry> cardListEntries);
    }
}
