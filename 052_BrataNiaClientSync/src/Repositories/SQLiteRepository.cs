/*
 * Base class for tables that mirror keyed list entries into the user database. Process creates the
 * table if needed and, when CreateStructure reports a change, lets the subclass run WriteRecords.
 * Subclasses then call ReplaceList, which reads stored keys, upserts the new entries in chunks and
 * deletes keys no longer present. Subclasses supply the table name and the SQL for creating,
 * upserting, reading keys and deleting.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using log4net;
using Dapper;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Repositories
{
    public abstract class SQLiteRepository<T, TKey> : ISQLiteRepository where T : IKeyedData<TKey>
    {
        /// <summary>
        /// One logger is shared by every subclass; messages carry TableName to tell them apart.
        /// </summary>
        protected static readonly ILog Log = LogManager.GetLogger("SQLiteRepository");
        private readonly IContext _context;

        protected abstract string TableName { get; }
        protected abstract string CreateStructureQuery { get; }
        protected abstract string SaveOrUpdateListEntriesQuery { get; }
        protected abstract string GetKeysQuery { get; }
        protected abstract string DeleteListEntriesQuery { get; }
        /// <summary>
        /// Rebuilt from Context on each access.
        /// </summary>
        protected virtual string ConnectionString => SQLiteHelper.GetUserDatabaseConnectionString(Context);
        protected virtual string DropStructureQuery => "DROP TABLE IF EXISTS " + TableName + ";";
        
        protected (string query, object param) ColumnCountQuery(string columnName) =>
            ($@"SELECT count(name) FROM pragma_table_info(@TableName) WHERE name = @columnName;",
                new { TableName, columnName }); 
        
        protected (string query, object param) ColumnTypeQuery(string columnName) =>
            ($@"SELECT type FROM pragma_table_info(@TableName) WHERE name = @columnName;",
                new { TableName, columnName });

        protected SQLiteRepository(IContext context)
        {
            _context = context;
        }

        protected IContext Context => _context ?? ContextManager.CurrentContext;

        protected abstract void WriteRecords();

        protected void SaveOrUpdateListEntry(T entry)
        {
            SaveOrUpdateListEntries(new List<T> { entry });
        }

        /// <summary>
        /// Example: stored keys A, B and C with entries A and D upsert A and D, then delete B and
        /// C. Null entries do nothing; an empty list deletes every key the key query returns.
        /// Except uses TKey's default equality, so keys must compare by value for the difference to
        /// be right.
        /// </summary>
        protected void ReplaceList(List<T> entries, string getKeysQuery = null, object getKeysParam = null)
        {
            if (entries == null)
            {
                return;
            }

            // Keys are read before the upsert, so the delete set is what was stored beforehand
            // minus what the new list holds.
            var keysInDb = GetKeys(getKeysQuery, getKeysParam);
            
            SaveOrUpdateListEntries(entries);
            DeleteListEntries(keysInDb.Except(entries.Select(e => e.GetKey())).ToList());
        }

        private IEnumerable<TKey> GetKeys(string sql = null, object param = null)
        {
            using (var conn = SQLiteHelper.CreateConnection(ConnectionString))
            {
                // Dapper maps each row to TKey; a custom query narrows the keys and so limits
                // which rows can be deleted.
                var rows = conn.Query<TKey>(sql ?? GetKeysQuery, param);
                return rows;
            }
        }

        protected void SaveOrUpdateListEntries(List<T> entries)
        {
            // ForEachChunk is given 1000, and each chunk it passes gets its own connection and
            // transaction; Dapper runs the statement once per entry. A failing chunk is rolled
            // back when its uncommitted transaction is disposed, while chunks committed earlier
            // stay.
            entries.ForEachChunk(subEntries =>
            {
                using (var conn = SQLiteHelper.CreateConnection(ConnectionString))
                {
                    conn.Open();
                    using (var transaction = conn.BeginTransaction())
                    {
                        conn.Execute(SaveOrUpdateListEntriesQuery, subEntries);
                        transaction.Commit();
                    }
                }
                Log.Info($"{subEntries.Count} {TableName} records inserted");
            }, 1000);
        }

        protected void DeleteListEntries(List<TKey> keys)
        {
            var keyType = typeof(TKey);
            keys.ForEachChunk(subKeys =>
            {
                using (var conn = SQLiteHelper.CreateConnection(ConnectionString))
                {
                    conn.Open();
                    using (var transaction = conn.BeginTransaction())
                    {
                        // Simple keys (string, Guid, primitives) are wrapped in an object exposing
                        // Keys for one execution. Composite keys are passed as a list, so Dapper
                        // runs the delete once per key and binds its properties.
                        conn.Execute(DeleteListEntriesQuery, keyType == typeof(string) || keyType == typeof(Guid) || keyType.IsPrimitive
                            ? (object)new { Keys = subKeys }
                            : subKeys);
                        transaction.Commit();
                    }
                }
                Log.Info($"{subKeys.Count} {TableName} records deleted");
            }, 1000);
        }

        /// <summary>
        /// Returns true only when the table did not exist and the create script ran; an existing
        /// table yields false.
        /// </summary>
        protected virtual bool CreateStructure()
        {
            using (var conn = SQLiteHelper.CreateConnection(ConnectionString))
            {
                var count = conn.ExecuteScalar<int>(
                     @"SELECT count(name) FROM sqlite_master WHERE type = 'table' AND name = @TableName;",
                     new { TableName });
                if (count > 0)
                {
                    return false;
                }
                conn.Execute(CreateStructureQuery);
                return true;
            }
        }

        public void Process()
        {
            try
            {
                // Records are written only when the structure changed, so an existing table is not
                // reseeded on every call.
                if (CreateStructure())
                {
                    WriteRecords();
                }
            }
            catch (Exception e)
            {
                // Exceptions from creating or writing are logged with the table name and
                // swallowed, so Process does not throw them.
                Log.Error("Failed to process " + TableName, e);
            }
        }

        public string GetTableName() { return TableName; }
    }
}
