/*
 * Keeps the custom precedent list in a SQLite table on top of the generic SQLiteRepository base.
 * This class feeds the base with its table name, schema script, and upsert, key and delete
 * queries. CreateStructure extends the base schema setup by adding columns the table may lack.
 * WriteRecords fills the table from CustomPrecedentList.xml in the context's custom precedent
 * folder. The list-saving members map onto the base ReplaceList and SaveOrUpdate calls, which is
 * how FileCustomPrecedentRepository mirrors its XML list here.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteCustomPrecedentRepository : SQLiteRepository<CustomPrecedentListEntry, string>, ICustomPrecedentRepository
    {
        protected override string TableName
        {
            get { return "CustomPrecedent"; }
        }
        protected override string CreateStructureQuery
        {
            get
            {
                // RecordId is the primary key, so each custom precedent id has one row, and the
                // extra index serves lookups by PrecedentId. IF NOT EXISTS makes the script
                // harmless to rerun.
                return @"CREATE TABLE IF NOT EXISTS CustomPrecedent (
                RecordId TEXT PRIMARY KEY,
                PrecedentId TEXT,
                Version INTEGER,
                Name TEXT,
                FormNumber TEXT,
                Code TEXT,
                ParentId TEXT,
                MatterTypeId TEXT,
                ShortcutId TEXT,
                Type TEXT,
                FileHash TEXT,
                UsedByPrecedentId TEXT,
                Created TEXT,
                DeleteCode INTEGER,
                Class TEXT,
                InstanceGuid TEXT,
                LastUpdate TEXT,
                ModifiedUserId TEXT );
              CREATE INDEX IF NOT EXISTS idxCustomPrecedentPrecedentId on CustomPrecedent(PrecedentId);";
            }
        }

        protected override string SaveOrUpdateListEntriesQuery => @"INSERT INTO CustomPrecedent (RecordId, PrecedentId, Version, Name, FormNumber, Code, ParentId, MatterTypeId, ShortcutId, Type, FileHash, UsedByPrecedentId, Created, DeleteCode, Class, InstanceGuid, LastUpdate, ModifiedUserId)
              VALUES (@CustomPrecedentId, @PrecedentId, @Version, @Name, @FormNumber, @Code, @ParentPrecedentId, @MatterTypeMatterTypeId, @ShortcutPrecedentId, @DocumentType, @FileHash, @UsedByPrecedentId, @Created, @DeleteCode, @Class, @InstanceGuid, @LastUpdate, @ModifiedUserId)
              ON CONFLICT(RecordId) DO UPDATE SET
                  PrecedentId = excluded.PrecedentId,
                  Version = excluded.Version,
                  Name = excluded.Name,
                  FormNumber = excluded.FormNumber,
                  Code = excluded.Code,
                  ParentId = excluded.ParentId,
                  MatterTypeId = excluded.MatterTypeId,
                  ShortcutId = excluded.ShortcutId,
                  Type = excluded.Type,
                  FileHash = excluded.FileHash,
                  UsedByPrecedentId = excluded.UsedByPrecedentId,
                  Created = excluded.Created,
                  DeleteCode = excluded.DeleteCode,
                  Class = excluded.Class,
                  InstanceGuid = excluded.InstanceGuid,
                  LastUpdate = excluded.LastUpdate,
                  ModifiedUserId = excluded.ModifiedUserId;";

        protected override string GetKeysQuery => "SELECT RecordId FROM CustomPrecedent;";
        protected override string DeleteListEntriesQuery => "DELETE FROM CustomPrecedent WHERE RecordId IN @Keys;";

        public SQLiteCustomPrecedentRepository() :this(null) {}
        public SQLiteCustomPrecedentRepository(IContext context) : base(context) {}

        /// <summary>
        /// Returns true at once when the base call does. Otherwise it checks for the FileHash and
        /// UsedByPrecedentId columns, adds any that is missing, and returns true only if a column
        /// was added. A table with FileHash but no UsedByPrecedentId gets one ALTER TABLE and
        /// returns true; a table with both returns false.
        /// </summary>
        protected override bool CreateStructure()
        {
            if (base.CreateStructure())
            {
                return true;
            }

            using (var conn = SQLiteHelper.CreateConnection(ConnectionString))
            {
                var (q1, p1) = ColumnCountQuery("FileHash");
                bool fileHash = conn.ExecuteScalar<int>(q1, p1) > 0;
                var (q2, p2) = ColumnCountQuery("UsedByPrecedentId");
                bool precedentId = conn.ExecuteScalar<int>(q2, p2) > 0;
                if (fileHash && precedentId)
                {
                    return false;
                }

                if (!fileHash)
                    conn.Execute("ALTER TABLE " + this.TableName + " ADD COLUMN FileHash TEXT;");
                if (!precedentId)
                    conn.Execute("ALTER TABLE " + this.TableName + " ADD COLUMN UsedByPrecedentId TEXT;");
            }
            return true;
        }

        protected override void WriteRecords()
        {
            string listFilePath = Path.Combine(Context.Storage.CustomPrecedentFolder, @"CustomPrecedentList.xml");

            // Without a list file nothing is written here.
            if (File.Exists(listFilePath))
            {
                var list = new CustomPrecedentList(XElement.Load(listFilePath));
                ReplaceList(list.CustomPrecedentListEntries, null, null);
            }
        }

        public IRepository New()
        {
            return new SQLiteCustomPrecedentRepository();
        }

        public void SaveCustomPrecedent(CustomPrecedent customPrecedent)
        {
            throw new NotImplementedException();
        }

        public void AddToList(Guid customPrecedentGuid)
        {
            throw new NotImplementedException();
        }

        public void SaveCustomPrecedentList(CustomPrecedentList customPrecedentList)
        {
            // Replaces the table contents with the list's entries through the base ReplaceList,
            // the same call WriteRecords uses.
            ReplaceList(customPrecedentList.CustomPrecedentListEntries, null, null);
        }

        public void SaveToList(List<CustomPrecedentListEntry> entries)
        {
            SaveOrUpdateListEntries(entries);
        }

        public void SaveToList(CustomPrecedentListEntry entry)
        {
            SaveOrUpdateListEntry(entry);
        }

        public void FireChangeNotification(CustomPrecedentListEntry entry)
        {
            throw new NotImplementedException();
        }

        public CustomPrecedent GetFromChangeQueue()
        {
            throw new NotImplementedException();
        }

        public void RemoveFromChangeQueue(CustomPrecedent customPrecedent)
        {
            throw new NotImplementedException();
        }

        public void MoveToPoisonQueue(Guid customPrecedentId)
        {
            throw new NotImplementedException();
        }


    }
}
