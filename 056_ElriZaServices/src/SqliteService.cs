using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using ElriZa.Services.Contracts;

namespace ElriZa.Services
{
    /// <summary>
    /// Opens the user's local database (User.db) with the instance database (LEAP.db) attached as
    /// LEAP, so one connection reads both; table names resolve across the two.
    /// </summary>
    public class SqliteService : ISqliteService
    {
        private const string LeapSchema = "LEAP";
        private readonly ILeapPathService _leapPathService;

        public SqliteService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;
        }

        public string UserDBConnectionString => new SQLiteConnectionStringBuilder { DataSource = _leapPathService.UserDatabasePath }.ConnectionString;

        public string LeapDbConnectionString => new SQLiteConnectionStringBuilder { DataSource = _leapPathService.LeapDatabasePath }.ConnectionString;

        /// <summary>
        /// The desktop program's cipher key is not part of these files: the plain SQLite engine
        /// here opens the databases as they are, so no key command is sent.
        /// </summary>
        public void RunCipherCommand(SQLiteConnection connection)
        {
        }

        public void AttachLeapDatabase(SQLiteConnection connection)
        {
            using (var command = connection.CreateCommand())
            {
                command.CommandText = "ATTACH DATABASE @path AS " + LeapSchema;
                command.Parameters.AddWithValue("@path", _leapPathService.LeapDatabasePath);
                command.ExecuteNonQuery();
            }
            RunCipherCommand(connection);
        }

        public SQLiteConnection ConnectToUserAndLeapDatabases()
        {
            var connection = new SQLiteConnection(UserDBConnectionString);
            connection.Open();
            RunCipherCommand(connection);
            AttachLeapDatabase(connection);
            return connection;
        }

        public async Task<bool> TableExists(IDbConnection connection, string tableName)
        {
            return await TablesExist(connection, new List<string> { tableName });
        }

        /// <summary>
        /// True when every name is a table or view of either database (names compared as SQLite
        /// does, ignoring case and the backticks that quote a name).
        /// </summary>
        public async Task<bool> TablesExist(IDbConnection connection, List<string> tableNames)
        {
            var existing = (await connection.QueryAsync<string>(
                "SELECT name FROM main.sqlite_master WHERE type IN ('table','view') " +
                "UNION SELECT name FROM " + LeapSchema + ".sqlite_master WHERE type IN ('table','view')"))
                .Select(n => n.ToLowerInvariant()).ToList();
            return tableNames.All(t => existing.Contains(t.Trim('`').ToLowerInvariant()));
        }
    }
}
