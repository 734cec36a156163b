/*
 * Mirrors card-to-person links into the CardPerson SQLite table through the SQLiteRepository base.
 * When the table is first created, WriteRecords seeds it from CardList.xml. The public Replace
 * methods later sync it from a full card list or from a subset of cards, flattening each card's
 * PersonListEntries into rows keyed by card and person.
 */
using PersonListEntry = BrataNia.Client.Sync.Model.CardListEntry.PersonListEntry;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using static BrataNia.Client.Sync.Model.CardListEntry;
using BrataNia.Client.Sync.Runtime;
using Polly;
using Polly.Retry;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteCardPersonRepository : SQLiteRepository<PersonListEntry, PersonListEntryKey>, ICardPersonRepository
    {
        protected override string TableName => "CardPerson";
        protected override string CreateStructureQuery =>
            $@"CREATE TABLE IF NOT EXISTS {TableName} (
                CardId TEXT,
                PersonId TEXT,
                PRIMARY KEY (CardId, PersonId) );
              CREATE INDEX IF NOT EXISTS idxCardPersonCardId on {TableName}(CardId);
              CREATE INDEX IF NOT EXISTS idxCardPersonPersonId on {TableName}(PersonId);";

        /// <summary>
        /// The table holds only key columns, so a pair already stored needs no update and the
        /// conflict is ignored.
        /// </summary>
        protected override string SaveOrUpdateListEntriesQuery =>
            $@"INSERT INTO {TableName} (CardId, PersonId)
              VALUES (@CardId, @PersonId)
              ON CONFLICT(CardId, PersonId) DO NOTHING;";

        protected override string GetKeysQuery =>
            $@"SELECT CardId, PersonId FROM {TableName};";

        protected override string DeleteListEntriesQuery =>
            $@"DELETE FROM {TableName} WHERE (CardId, PersonId) IN (VALUES (@CardId, @PersonId));";

        public SQLiteCardPersonRepository() : this(null) { }

        public SQLiteCardPersonRepository(IContext context) : base(context) { }

        /// <summary>
        /// Runs only when the base Process has just created the table; without CardList.xml the
        /// table stays empty.
        /// </summary>
        protected override void WriteRecords()
        {
            var cardListPath = Path.Combine(Context.Storage.CardFolder, "CardList.xml");
            if (File.Exists(cardListPath))
            {
                var cardList = new CardList(XElement.Load(cardListPath));
                var cardPersonListEntries = GetCardPersonListEntries(cardList.CardListEntries);
                // No scoped key query is passed, so any stored pair missing from the file is
                // deleted.
                ReplaceList(cardPersonListEntries);
            }
        }

        /// <summary>
        /// The new instance has no injected context and so uses ContextManager.CurrentContext
        /// through the base.
        /// </summary>
        public IRepository New()
        {
            return new SQLiteCardPersonRepository();
        }
        
        public void ReplaceCardPersonListEntries(CardList cardList)
        {
            ReplaceList(GetCardPersonListEntries(cardList.CardListEntries));
        }
        
        public void ReplaceCardPersonListEntries(List<CardListEntry> cardListEntries)
        {
            // Limits deletion to rows of the given cards. Example: with stored X–P1, X–P2 and
            // Z–P3, replacing with card X holding only P1 deletes X–P2 and keeps Z–P3. Dapper
            // expands the IN @CardIds list.
            const string getKeysQuery = "SELECT CardId, PersonId FROM CardPerson WHERE CardId IN @CardIds;";
            var getKeysParam = new { CardIds = cardListEntries.Select(cardListEntry => cardListEntry.CardGuidAsString) };
            var cardPersonListEntries = GetCardPersonListEntries(cardListEntries);
            ReplaceList(cardPersonListEntries, getKeysQuery, getKeysParam);
        }

        private static List<PersonListEntry> GetCardPersonListEntries(IEnumerable<CardListEntry> cardListEntries)
        {
            return cardListEntries.SelectMany(cardListEntry => cardListEntry.PersonListEntries).ToList();
        }
    }
}
