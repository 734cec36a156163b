/*
 * Keeps local precedent list entries in an SQLite table keyed by BasePrecedentId, mirroring the
 * XML list. Entries with DeleteCode 0 are upserted, and others are deleted by key. WriteRecords
 * rebuilds the table from LocalList.xml, keeping only entries not marked deleted. Only the list
 * members are implemented; the file and queue members throw NotSupportedException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Dapper;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteLocalPrecedentChangeRepository : SQLiteRepository<LocalPrecedentChangeListEntry, string>, ILocalPrecedentChangeRepository
    {
        protected override string TableName => "LocalPrecedent";

        /// <summary>
        /// BasePrecedentId is UNIQUE, which is the conflict target the upsert query needs.
        /// </summary>
        protected override string CreateStructureQuery => @"CREATE TABLE IF NOT EXISTS LocalPrecedent (
                RecordId TEXT PRIMARY KEY,
                BasePrecedentId TEXT UNIQUE,
                Created TEXT,
                UserId TEXT,
                InstanceGuid TEXT,
                Name TEXT,
                ParentId TEXT,
                PrecedentDeleteCode INTEGER,
                PrecedentCode TEXT,
                PrecedentClass TEXT,
                ContainerId TEXT,
                MatterTypeId TEXT );
              CREATE INDEX IF NOT EXISTS idxLocalPrecedentBasePrecedentId on LocalPrecedent(BasePrecedentId);";

        protected override string SaveOrUpdateListEntriesQuery =>
            @"INSERT INTO LocalPrecedent (RecordId, BasePrecedentId, Created, UserId, InstanceGuid, Name, ParentId, PrecedentDeleteCode, PrecedentCode, PrecedentClass, ContainerId, MatterTypeId)
              VALUES (@RecordId, @BasePrecedentId, @Created, @UserId, @InstanceGuid, @Name, @ParentId, @Delete, @PrecedentCode, @PrecedentClass, @ContainerId, @MatterTypeId)
              ON CONFLICT(BasePrecedentId) DO UPDATE SET
                  RecordId = excluded.RecordId,
                  Created = excluded.Created,
                  UserId = excluded.UserId,
                  InstanceGuid = excluded.InstanceGuid,
                  Name = excluded.Name,
                  ParentId = excluded.ParentId,
                  PrecedentDeleteCode = excluded.PrecedentDeleteCode,
                  PrecedentCode = excluded.PrecedentCode,
                  PrecedentClass = excluded.PrecedentClass,
                  ContainerId = excluded.ContainerId,
                  MatterTypeId = excluded.MatterTypeId;";

        protected override string GetKeysQuery => @"SELECT BasePrecedentId FROM LocalPrecedent;";

        protected override string DeleteListEntriesQuery => @"DELETE FROM LocalPrecedent WHERE BasePrecedentId IN @Keys;";

        public SQLiteLocalPrecedentChangeRepository() : this(null)
        { }

        public SQLiteLocalPrecedentChangeRepository(IContext context) : base(context) { }

        /// <summary>
        /// Loads every Local element from LocalPrecedentChangeFolder/LocalList.xml, drops those
        /// with a non-zero DeleteCode, and passes the rest to ReplaceList. Does nothing if the file
        /// is absent.
        /// </summary>
        protected override void WriteRecords()
        {
            var listFile = Path.Combine(Context.Storage.LocalPrecedentChangeFolder, "LocalList.xml");
            if (!File.Exists(listFile))
                return;
            var records = XElement.Load(listFile)
                .FindMany("Local")
                .Select(record => new LocalPrecedentChangeListEntry(record))
                .Where(record => record.DeleteCode == 0)
                .ToList();
            ReplaceList(records, null, null);
        }

        public void Save(LocalPrecedentChange localPrecedentChange)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Splits the batch: DeleteCode 0 entries go to one upsert call and the rest to one delete
        /// call. Upserts run before deletes, so if the same key appears in both lists within a
        /// batch, the row ends up deleted.
        /// </summary>
        public void AddToList(List<LocalPrecedentChange> localPrecedentChanges)
        {
            var saveRecords = new List<LocalPrecedentChangeListEntry>();
            var deleteKeys = new List<string>();

            foreach (var localPrecedentChange in localPrecedentChanges)
            {
                var record =new LocalPrecedentChangeListEntry(localPrecedentChange.ToListEntry());

                if (record.DeleteCode == 0)
                {
                    saveRecords.Add(record);
                }
                else
                {
                    deleteKeys.Add(record.GetKey());
                }
            }

            SaveOrUpdateListEntries(saveRecords);
            DeleteListEntries(deleteKeys);
        }      
        
        /// <summary>
        /// Single-entry form: upserts when DeleteCode is 0, otherwise deletes the row with that
        /// key.
        /// </summary>
        public void AddToList(LocalPrecedentChange localPrecedentChange)
        {
            var record = new LocalPrecedentChangeListEntry(localPrecedentChange.ToListEntry());

            if (record.DeleteCode == 0)
            {
                SaveOrUpdateListEntry(record);
                return;
            }
            DeleteListEntries(new List<string>{record.GetKey()});

        }

        public void FireChangeNotification(LocalPrecedentChange localPrecedentChange)
        {
            throw new NotSupportedException();
        }

        public LocalPrecedentChange Find(string basePrecedentId)
        {
            throw new NotSupportedException();
        }

        public LocalPrecedentChange GetFromChangeQueue()
        {
            throw new NotSupportedException();
        }

        public void RemoveFromChangeQueue(LocalPrecedentChange localPrecedentChange)
        {
            throw new NotSupportedException();
        }

        public void MoveToPoisonQueue(LocalPrecedentChange localPrecedentChange)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returns a new instance built with a null context, which is passed on to the base
        /// constructor.
        /// </summary>
        public IRepository New()
        {
            return new SQLiteLocalPrecedentChangeRepository();
        }
    }
    
}
