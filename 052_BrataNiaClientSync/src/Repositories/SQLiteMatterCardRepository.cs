/*
 * Stores matter-to-card rows in the MatterCards table. Each row ties a card and a table to a
 * matter, along with substitution table, matter card id, description, display sequence and order.
 * It follows the SQLiteRepository pattern of the other list tables, but overrides CreateStructure
 * to add columns missing from an older table and report a change, so Process reseeds the rows from
 * MatterList.xml. The public Replace methods sync either every matter's cards or only those of the
 * given matters.
 */
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using static BrataNia.Client.Sync.Model.MatterListEntry;
using BrataNia.Client.Sync.Runtime;
using Polly.Retry;
using Dapper;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteMatterCardRepository : SQLiteRepository<MatterListEntry.CardListEntry, CardListEntryKey>, IMatterCardRepository
    {
        protected override string TableName => "MatterCards";
        /// <summary>
        /// The full create script already holds every column and index that the upgrade path in
        /// CreateStructure adds.
        /// </summary>
        protected override string CreateStructureQuery =>
            $@"CREATE TABLE IF NOT EXISTS {TableName} (
                MatterId TEXT,
                CardId TEXT,
                TableId TEXT,
                SubstitutionTableId TEXT,
                MatterCardId TEXT,
                TableDescription TEXT,
                DisplaySequence TEXT,
                CardOrder TEXT,
                PRIMARY KEY (MatterId, CardId, TableId) );
              CREATE INDEX IF NOT EXISTS idxMatterCardsMatterId on {TableName}(MatterId);
              CREATE INDEX IF NOT EXISTS idxMatterCardsCardId on {TableName}(CardId);
              CREATE INDEX IF NOT EXISTS idxMatterCardsTableId on {TableName}(TableId);
              CREATE INDEX IF NOT EXISTS idxMatterCardsSubsTableId ON {TableName}(SubstitutionTableId);
              CREATE INDEX IF NOT EXISTS idxMatterCardId ON {TableName}(MatterCardId);";

        protected override string SaveOrUpdateListEntriesQuery =>
            $@"INSERT INTO {TableName} (MatterId, CardId, TableId, SubstitutionTableId,
              MatterCardId, TableDescription, DisplaySequence, CardOrder)
              VALUES (@MatterId, @CardId, @TableId, @SubstitutionTableId,
              @MatterCardId, @Description, @DisplaySequence, @Order)
              ON CONFLICT(MatterId, CardId, TableId) DO UPDATE SET
                  SubstitutionTableId = excluded.SubstitutionTableId,
                  MatterCardId = excluded.MatterCardId,
                  TableDescription = excluded.TableDescription,
                  DisplaySequence = excluded.DisplaySequence,
                  CardOrder = excluded.CardOrder;";

        protected override string GetKeysQuery =>
            $@"SELECT MatterId, CardId, TableId FROM {TableName};";

        protected override string DeleteListEntriesQuery =>
            $@"DELETE FROM {TableName} WHERE (MatterId, CardId, TableId) IN (VALUES (@MatterId, @CardId, @TableId));";

        public SQLiteMatterCardRepository() : this(null) { }

        public SQLiteMatterCardRepository(IContext context) : base(context) { }

        /// <summary>
        /// Returns true when the table was just created or when columns had to be added, and both
        /// cases make Process call WriteRecords. Returns false when the table already had every
        /// column.
        /// </summary>
        protected override bool CreateStructure()
        {
            if (base.CreateStructure())
            {
                return true;
            }

            // Reached only for an existing table, which may lack any of the four later columns.
            using (var sqlConnection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                var (matterCardIdColumnCountQuery, matterCardIdColumnParam) = ColumnCountQuery("MatterCardId");
                bool hasMatterCardIdColumn = sqlConnection.ExecuteScalar<int>(matterCardIdColumnCountQuery, matterCardIdColumnParam) > 0;
                var (tableDescriptionColumnCountQuery, tableDescriptionColumnParam) = ColumnCountQuery("TableDescription");
                bool hasTableDescriptionColumn = sqlConnection.ExecuteScalar<int>(tableDescriptionColumnCountQuery, tableDescriptionColumnParam) > 0;
                var (displaySequenceColumnCountQuery, displaySequenceColumnParam) = ColumnCountQuery("DisplaySequence");
                bool hasDisplaySequenceColumn = sqlConnection.ExecuteScalar<int>(displaySequenceColumnCountQuery, displaySequenceColumnParam) > 0;
                var (cardOrderColumnCountQuery, cardOrderColumnParam) = ColumnCountQuery("CardOrder");
                bool hasCardOrderColumn = sqlConnection.ExecuteScalar<int>(cardOrderColumnCountQuery, cardOrderColumnParam) > 0;

                if (hasMatterCardIdColumn && hasTableDescriptionColumn && hasDisplaySequenceColumn && hasCardOrderColumn)
                {
                    return false;
                }
                
                // SQLite fills existing rows with NULL in an added column; the following
                // WriteRecords upsert sets values for every key still in MatterList.xml. Example:
                // a table lacking only CardOrder gets that column, the index statement runs, and
                // true is returned.
                if (!hasMatterCardIdColumn)
                {
                    sqlConnection.Execute($"ALTER TABLE {TableName} ADD COLUMN MatterCardId TEXT;");
                }
                if (!hasTableDescriptionColumn)
                {
                    sqlConnection.Execute($"ALTER TABLE {TableName} ADD COLUMN TableDescription TEXT;");
                }
                if (!hasDisplaySequenceColumn)
                {
                    sqlConnection.Execute($"ALTER TABLE {TableName} ADD COLUMN DisplaySequence TEXT;");
                }
                if (!hasCardOrderColumn)
                {
                    sqlConnection.Execute($"ALTER TABLE {TableName} ADD COLUMN CardOrder TEXT;");
                }
                // Runs after the ALTERs because the index needs MatterCardId to exist; IF NOT
                // EXISTS makes it harmless when the index is already present.
                sqlConnection.Execute($"CREATE INDEX IF NOT EXISTS idxMatterCardId ON {TableName}(MatterCardId);");
            }
            return true;
        }

        /// <summary>
        /// Seeds from MatterList.xml only when the file exists, and deletes stored rows missing
        /// from it.
        /// </summary>
        protected override void WriteRecords()
        {
            var matterListPath = Path.Combine(Context.Storage.MatterFolder, "MatterList.xml");
            if (File.Exists(matterListPath))
            {
                var matterList = new AllMatterList(XElement.Load(matterListPath));
                var matterCardListEntries = GetMatterCardListEntries(matterList.MatterListEntries);
                ReplaceList(matterCardListEntries);
            }
        }

        /// <summary>
        /// The new instance has no injected context and uses ContextManager.CurrentContext.
        /// </summary>
        public IRepository New()
        {
            return new SQLiteMatterCardRepository();
        }
        
        public void ReplaceMatterCardListEntries(MatterList matterList)
        {
            ReplaceList(GetMatterCardListEntries(matterList.MatterListEntries));
        }
        
        public void ReplaceMatterCardListEntries(List<MatterListEntry> matterListEntries)
        {
            // Restricts the stored keys to the given matters so that other matters' card rows
            // survive the delete step.
            const string getKeysQuery = "SELECT MatterId, CardId, TableId FROM MatterCards WHERE MatterId IN @MatterIds;";
            var getKeysParam = new { MatterIds = matterListEntries.Select(matterListEntry => matterListEntry.MatterGuidAsString) };
            var matterCardListEntries = GetMatterCardListEntries(matterListEntries);
            ReplaceList(matterCardListEntries, getKeysQuery ,getKeysParam);
        }

        private static List<MatterListEntry.CardListEntry> GetMatterCardListEntries(IEnumerable<MatterListEntry> matterListEntries)
        {
            return matterListEntries.SelectMany(matterListEntry => matterListEntry.CardListEntries).ToList();
        }
    }
}
