/*
 * Keeps the card list in a SQLite table named CardList, keyed by the card id as text. The table
 * schema and the upsert, key and delete statements are supplied to the generic SQLiteRepository
 * base. CreateStructure extends the base step by adding the CardNumber column and its index to a
 * table that lacks them. WriteRecords seeds the table from CardList.xml when that file exists.
 * SaveCardList replaces the stored list, and SaveCardListEntries passes entries to the base
 * save-or-update step.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Dapper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteCardRepository : SQLiteRepository<CardListEntry, string>, ICardRepository
    {
        protected override string TableName => "CardList";
        protected override string CreateStructureQuery =>
            @"CREATE TABLE IF NOT EXISTS CardList (
                CardId TEXT PRIMARY KEY,
                DeleteCode INTEGER,
                Type TEXT,
                CompanyName TEXT,
                TradingName TEXT,
                IsSupplier INTEGER,
                PreviousShortName TEXT,
                PropertySuburb TEXT,
                ShortName TEXT,
                FullName TEXT,
                InstanceGuid TEXT,
                Version INTEGER,
                CardNumber INTEGER);
              CREATE INDEX IF NOT EXISTS idxCardFullName on CardList(FullName);
              CREATE INDEX IF NOT EXISTS idxCardListCardId on CardList(CardId);
              CREATE INDEX IF NOT EXISTS idxCardListDeleteCode on CardList(DeleteCode);
              CREATE INDEX IF NOT EXISTS idxCardShortName on CardList(ShortName);
              CREATE INDEX IF NOT EXISTS idxCardListCardNumber on CardList(CardNumber);";
        protected override string SaveOrUpdateListEntriesQuery =>
            @"INSERT INTO CardList (CardId, DeleteCode, Type, CompanyName, TradingName, IsSupplier, PreviousShortName, PropertySuburb, ShortName, FullName, InstanceGuid, Version, CardNumber)
              VALUES (@CardGuidAsString, @DeleteCode, @Type, @CompanyName, @TradingName, @IsSupplier, @PreviousShortName, @PropertySuburb, @ShortName, @FullName, @InstanceGuid, @Version, @CardNumber)
              ON CONFLICT(CardId) DO UPDATE SET
                  DeleteCode = excluded.DeleteCode,
                  Type = excluded.Type,
                  CompanyName = excluded.CompanyName,
                  TradingName = excluded.TradingName,
                  IsSupplier = excluded.IsSupplier,
                  PreviousShortName = excluded.PreviousShortName,
                  PropertySuburb = excluded.PropertySuburb,
                  ShortName = excluded.ShortName,
                  FullName = excluded.FullName,
                  InstanceGuid = excluded.InstanceGuid,
                  Version = excluded.Version,
                  CardNumber = excluded.CardNumber;";
        protected override string GetKeysQuery => "SELECT CardId FROM CardList;";
        protected override string DeleteListEntriesQuery => "DELETE FROM CardList WHERE CardId IN @Keys;";

        public SQLiteCardRepository() : this(null)
        {
        }

        public SQLiteCardRepository(IContext context) : base(context)
        {
        }

        protected override bool CreateStructure()
        {
            // When the base step returns true, that result is returned at once and no column check
            // runs.
            var existingTable = base.CreateStructure();

            if (existingTable)
                return true; // skip
            
            
            using (var connection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                var (alterSql, parameters) = ColumnCountQuery("CardNumber");
                // If the scalar from ColumnCountQuery for CardNumber is above zero, nothing is
                // altered and false is returned.
                if (connection.ExecuteScalar<int>(alterSql, parameters) > 0) return false;

                // Otherwise the CardNumber column is added, existing rows hold NULL in it, and its
                // index is created.
                var sql = @"ALTER TABLE CardList ADD COLUMN CardNumber INTEGER;
                                        CREATE INDEX IF NOT EXISTS idxCardListCardNumber on CardList(CardNumber);";

                connection.Execute(sql);
            }

            return true;
        }

        protected override void WriteRecords()
        {
            // Import from XML for legacy compatibility.
            var xmlPath = Path.Combine(Context.Storage.CardFolder, "CardList.xml");
            // Without CardList.xml, the table is left as it is.
            if (!File.Exists(xmlPath)) return;
            
            var cardList = new CardList(XElement.Load(xmlPath));
            // ReplaceList is given every entry parsed from the XML file.
            ReplaceList(cardList.CardListEntries);
        }

        public IRepository New()
        {
            return new SQLiteCardRepository();
        }

        public void Save(Card card)
        {
            throw new NotImplementedException();
        }

        public void SaveCardList(CardList cardList)
        {
            // Passes the complete list to ReplaceList in the base class. FileCardRepository calls
            // this before writing CardList.xml.
            ReplaceList(cardList.CardListEntries);
        }

        public void MergeCardList(CardList cardList)
        {
            throw new NotImplementedException();
        }

        public void SaveCardListEntry(CardListEntry cardListEntry)
        {
            throw new NotImplementedException();
        }

        public void SaveCardListEntries(List<CardListEntry> cardListEntries)
        {
            // FileCardRepository.SaveCardListEntries calls this only after it has found that
            // CardList.xml exists.
            SaveOrUpdateListEntries(cardListEntries);
        }

        public void SaveCardListEntryAndFireChangeNotification(CardListEntry entry)
        {
            throw new NotImplementedException();
        }

        public Card Find(Guid cardGuid)
        {
            throw new NotImplementedException();
        }

        public CardPersonList FindCardPersonList(Guid cardGuid)
        {
            throw new NotImplementedException();
        }

        public Card GetFromChangeQueue()
        {
            throw new NotImplementedException();
        }

        public void RemoveFromChangeQueue(Card card)
        {
            throw new NotImplementedException();
        }

        public void MoveToPoisonQueue(Guid cardGuid)
        {
            throw new NotImplementedException();
        }
    }
}
