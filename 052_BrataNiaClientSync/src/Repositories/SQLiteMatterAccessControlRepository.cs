/*
 * Keeps the MatterAccessControl table in step with each matter's access-control entries, stored as
 * rows keyed by matter id and allowed additional staff id. The SQLiteRepository base creates the
 * table and, only on first creation, calls WriteRecords to seed it from MatterList.xml. The public
 * Replace methods later sync it either from a full matter list or only for the matters given.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using static BrataNia.Client.Sync.Model.MatterListEntry;
using BrataNia.Client.Sync.Runtime;
using Polly.Retry;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteMatterAccessControlRepository : SQLiteRepository<AccessControlListEntry, AccessControlListEntryKey>, IMatterAccessControlRepository
    {
        protected override string TableName => "MatterAccessControl";
        protected override string CreateStructureQuery =>
            $@"CREATE TABLE IF NOT EXISTS {TableName} (
                MatterId TEXT,
                AllowedAdditionalStaffId TEXT,
                PRIMARY KEY (MatterId, AllowedAdditionalStaffId) );
              CREATE INDEX IF NOT EXISTS idxMatterAccessControlMatterId on {TableName}(MatterId);
              CREATE INDEX IF NOT EXISTS idxMatterAccessControlAllowedAdditionalStaffId on {TableName}(AllowedAdditionalStaffId);";

        /// <summary>
        /// Both columns form the primary key, so an existing pair is left as it is.
        /// </summary>
        protected override string SaveOrUpdateListEntriesQuery =>
            $@"INSERT INTO {TableName} (MatterId, AllowedAdditionalStaffId)
              VALUES (@MatterId, @AllowedAdditionalStaffId)
              ON CONFLICT(MatterId, AllowedAdditionalStaffId) DO NOTHING;";

        protected override string GetKeysQuery =>
            $@"SELECT MatterId, AllowedAdditionalStaffId FROM {TableName};";

        /// <summary>
        /// The row-value IN form matches both key columns of one key; the base binds the keys one
        /// at a time.
        /// </summary>
        protected override string DeleteListEntriesQuery =>
            $@"DELETE FROM {TableName} WHERE (MatterId, AllowedAdditionalStaffId) IN (VALUES (@MatterId, @AllowedAdditionalStaffId));";

        public SQLiteMatterAccessControlRepository() : this(null) { }

        public SQLiteMatterAccessControlRepository(IContext context) : base(context) { }

        /// <summary>
        /// Called by Process only when the table has just been created; a missing MatterList.xml
        /// leaves the table empty.
        /// </summary>
        protected override void WriteRecords()
        {
            var matterListPath = Path.Combine(Context.Storage.MatterFolder, "MatterList.xml");
            if (File.Exists(matterListPath))
            {
                // The file is read as an AllMatterList, and every matter's
                // AccessControlListEntries are flattened into one list.
                var matterList = new AllMatterList(XElement.Load(matterListPath));
                var accessControlListEntries = GetMatterAccessControlListEntries(matterList.MatterListEntries);
                ReplaceList(accessControlListEntries);
            }
        }

        public IRepository New()
        {
            return new SQLiteMatterAccessControlRepository();
        }
        
        public void ReplaceMatterAccessControlListEntries(MatterList matterList)
        {
            // Without a scoped key query, every stored pair absent from the list is deleted,
            // including pairs of matters not in it.
            ReplaceList(GetMatterAccessControlListEntries(matterList.MatterListEntries));
        }

        public void ReplaceMatterAccessControlListEntries(List<MatterListEntry> matterListEntries)
        {
            // Scopes the stored keys to the given matters, so matters left out keep their rows.
            // Example: with stored M1–S1, M1–S2 and M2–S3, replacing with M1 allowing only S1
            // deletes M1–S2 and keeps M2–S3.
            const string getKeysQuery = "SELECT MatterId, AllowedAdditionalStaffId FROM MatterAccessControl WHERE MatterId IN @MatterIds;";
            var getKeysParam = new { MatterIds = matterListEntries.Select(matterListEntry => matterListEntry.MatterGuidAsString) };
            var accessControlListEntries = GetMatterAccessControlListEntries(matterListEntries);
            ReplaceList(accessControlListEntries, getKeysQuery, getKeysParam);
        }

        private static List<AccessControlListEntry> GetMatterAccessControlListEntries(IEnumerable<MatterListEntry> matterListEntries)
        {
            return matterListEntries.SelectMany(matterListEntry => matterListEntry.AccessControlListEntries).ToList();
        }
    }
}
