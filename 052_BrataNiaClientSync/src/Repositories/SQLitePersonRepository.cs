/*
 * Keeps person list entries in a SQLite table named PersonList. This class supplies the table name
 * and SQL text, and the SQLiteRepository base runs them. Saving a whole person list goes through
 * ReplaceList, while SavePersonListEntries upserts a batch keyed by PersonId. CreateStructure adds
 * MiddleName to tables created without it, and WriteRecords fills the table from PersonList.xml.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Xml.Linq;
using Dapper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLitePersonRepository : SQLiteRepository<PersonListEntry, string>, IPersonRepository
    {
        protected override string TableName { get => "PersonList"; }

        protected override string CreateStructureQuery {
            get => @"CREATE TABLE IF NOT EXISTS PersonList (
                PersonId TEXT PRIMARY KEY,
                Salutation TEXT,
                FirstName TEXT,
                MiddleName TEXT,
                LastName TEXT,
                DeleteCode INTEGER,
                Version INTEGER );";
        }

        /// <summary>
        /// This is an upsert: a row with a new PersonId is inserted, and an existing one has every
        /// other column overwritten from "excluded", which is SQLite's name for the row that was
        /// proposed. The parameters are bound by name from entry properties, so the key comes from
        /// PersonGuidAsString.
        /// </summary>
        protected override string SaveOrUpdateListEntriesQuery {
            get => @"INSERT INTO PersonList (PersonId, Salutation, FirstName, MiddleName, LastName, DeleteCode, Version)
              VALUES (@PersonGuidAsString, @Salutation, @FirstName, @MiddleName, @LastName, @DeleteCode, @Version)
              ON CONFLICT(PersonId) DO UPDATE SET
                  Salutation = excluded.Salutation,
                  FirstName = excluded.FirstName,
                  MiddleName = excluded.MiddleName,
                  LastName = excluded.LastName,
                  DeleteCode = excluded.DeleteCode,
                  Version = excluded.Version;";
        }

        protected override string GetKeysQuery { get => "SELECT PersonId FROM PersonList;"; }

        protected override string DeleteListEntriesQuery { get => "DELETE FROM PersonList WHERE PersonId IN @Keys;"; }
        
        public SQLitePersonRepository() : this(null) { }

        public SQLitePersonRepository(IContext context) : base(context) { }

        /// <summary>
        /// If the base returns true, this returns true without looking at columns. Otherwise it
        /// counts MiddleName columns: it returns false when the column exists, and adds it and
        /// returns true when it doesn't.
        /// </summary>
        protected override bool CreateStructure()
        {
            if (base.CreateStructure())
            {
                return true;
            }

            using (SQLiteConnection connection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                // The helper gives back the SQL text and its parameter object as a pair, which are
                // used as Item1 and Item2.
                var columnCountStructure = ColumnCountQuery("MiddleName");
                string columnCountQuery = columnCountStructure.Item1;
                object queryParameter = columnCountStructure.Item2;
                
                bool middleNameExists = connection.ExecuteScalar<int>(columnCountQuery, queryParameter) > 0;

                if (middleNameExists)
                {
                    return false;
                }
                
                if (!middleNameExists)
                {
                    connection.Execute("ALTER TABLE " + TableName + " ADD COLUMN MiddleName TEXT;");
                }
            }

            return true;
        }

        /// <summary>
        /// Loads PersonList.xml with XElement.Load and replaces the table's list with its entries.
        /// A missing file leaves the table untouched.
        /// </summary>
        protected override void WriteRecords()
        {
            string path = Path.Combine(Context.Storage.PersonFolder, "PersonList.xml");
            if (File.Exists(path))
            {
                ReplaceList(new PersonList(XElement.Load(path)).PersonListEntries);
            }
        }

        public IRepository New()
        {
            return new SQLitePersonRepository();
        }

        public void Save(Person person)
        {
            throw new NotImplementedException();
        }

        public void MoveToPoisonQueue(Guid personId)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Both full-list saves replace the list in the same way.
        /// </summary>
        public void SavePersonList(PersonList personList)
        {
            ReplaceList(personList.PersonListEntries);
        }

        public void MergePersonList(PersonList personList)
        {
            throw new NotImplementedException();
        }

        public void SavePersonListNoMap(PersonList personList)
        {
            ReplaceList(personList.PersonListEntries);
        }

        public void SavePersonListEntry(PersonListEntry entry)
        {
            throw new NotImplementedException();
        }

        public void SavePersonListEntries(List<PersonListEntry> entries)
        {
            SaveOrUpdateListEntries(entries);
        }

        public void SavePersonListEntryAndFireChangeNotification(PersonListEntry entry)
        {
            throw new NotImplementedException();
        }

        public Person FindByGlobalId(Guid personId)
        {
            throw new NotImplementedException();
        }

        public PersonListEntry FindPersonListEntry(Guid personGuid)
        {
            throw new NotImplementedException();
        }

        public Person GetFromChangeQueue()
        {
            throw new NotImplementedException();
        }

        public void RemoveFromChangeQueue(Person person)
        {
            throw new NotImplementedException();
        }
    }
}
