/*
 * Keeps a TableUpdate table in SQLite with one row per watched table and the time that table last
 * changed. Three triggers per watched table, created with the table, stamp LastModified after
 * every insert, update or delete on it. WriteRecords adds a row for each configured name, and an
 * existing row keeps its timestamp because the insert ignores conflicts.
 */
using Dapper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    public class SQLiteTableUpdateRepository : SQLiteRepository<TableEntry, string>
    {
        /// <summary>
        /// SQLite's 'now' is UTC, so this yields UTC time as text with fractional seconds.
        /// </summary>
        private const string DateTimeNow = "strftime('%Y-%m-%d %H:%M:%f', 'now')";

        private readonly List<string> _tableNames;
        protected override string TableName => "TableUpdate";
        protected override string CreateStructureQuery => @"CREATE TABLE IF NOT EXISTS TableUpdate (
                TableName TEXT PRIMARY KEY NOT NULL,
                LastModified TEXT NOT NULL );" + CreateTriggersQuery();
        /// <summary>
        /// ON CONFLICT DO NOTHING keeps an existing row's LastModified, so reseeding does not reset
        /// change times.
        /// </summary>
        protected override string SaveOrUpdateListEntriesQuery
            => @"INSERT INTO TableUpdate (TableName, LastModified)
               VALUES (@TableName, strftime('%Y-%m-%d %H:%M:%f', 'now'))
               ON CONFLICT(TableName) DO NOTHING;";
        protected override string GetKeysQuery => @"SELECT TableName FROM TableUpdate;";
        protected override string DeleteListEntriesQuery => @"DELETE FROM TableUpdate WHERE TableName IN @Keys;";
        protected override string DropStructureQuery => base.DropStructureQuery + DropTriggersQuery();

        public SQLiteTableUpdateRepository(IContext context, List<string> tableNames)
            : base(context)
        {
            _tableNames = tableNames;
        }

        /// <summary>
        /// When the LastModified column is reported as INTEGER, the table and its triggers are
        /// dropped before being recreated. Otherwise the IF NOT EXISTS statements leave existing
        /// data and triggers in place. The method returns true in both cases.
        /// </summary>
        protected override bool CreateStructure()
        {
            using (var connection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                // migration for LastModified column type changed from INTEGER to TEXT
                var (sql, param) = ColumnTypeQuery("LastModified");
                if (connection.ExecuteScalar<string>(sql, param) == "INTEGER")
                {
                    connection.Execute(DropStructureQuery);
                }

                connection.Execute(CreateStructureQuery);
            }

            return true;
        }

        /// <summary>
        /// Passes one TableEntry per configured table name to ReplaceList.
        /// </summary>
        protected override void WriteRecords()
        {
            ReplaceList(_tableNames.Select(tableName => new TableEntry(tableName)).ToList(), null, null);
        }

        /// <summary>
        /// The Aggregate seed is null, and null plus a string in C# yields the string, so an empty
        /// name list returns null and adds no triggers. Example: the names ["A","B"] give six
        /// triggers, A_After_Insert through B_After_Delete.
        /// </summary>
        private string CreateTriggersQuery()
        {
            return _tableNames.Aggregate((string)null, (current, tableName) =>
                current +
                @$"CREATE TRIGGER IF NOT EXISTS {tableName}_After_Insert AFTER INSERT ON {tableName}
                             BEGIN
                               UPDATE {TableName} SET LastModified = strftime('%Y-%m-%d %H:%M:%f', 'now') WHERE TableName = '{tableName}';
                             END;
                             CREATE TRIGGER IF NOT EXISTS {tableName}_After_Update AFTER UPDATE ON {tableName}
                             BEGIN
                               UPDATE {TableName} SET LastModified = strftime('%Y-%m-%d %H:%M:%f', 'now') WHERE TableName = '{tableName}';
                             END;
                             CREATE TRIGGER IF NOT EXISTS {tableName}_After_Delete AFTER DELETE ON {tableName}
                             BEGIN
                               UPDATE {TableName} SET LastModified = strftime('%Y-%m-%d %H:%M:%f', 'now') WHERE TableName = '{tableName}';
                             END;");
        }

        /// <summary>
        /// Builds three DROP TRIGGER statements per table name. An empty list contributes nothing
        /// to the drop query.
        /// </summary>
        private string DropTriggersQuery()
        {
            return _tableNames.Aggregate((string)null, (current, tableName) =>
                current +
                @$"DROP TRIGGER IF EXISTS {tableName}_After_Insert;
                             DROP TRIGGER IF EXISTS {tableName}_After_Update;
                             DROP TRIGGER IF EXISTS {tableName}_After_Delete;");
        }
    }
}
