/*
 * Supplies connection strings for a user database and a Leap database, plus SQLiteConnection
 * helpers: a cipher command, attaching the Leap database, one connection to both databases, and
 * async checks for whether tables exist.
 */
using System.Data;
using System.Data.SQLite;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface ISqliteService
	{
		string UserDBConnectionString { get; }

		string LeapDbConnectionString { get; }

		void RunCipherCommand(SQLiteConnection connection);

		void AttachLeapDatabase(SQLiteConnection connection);

		SQLiteConnection ConnectToUserAndLeapDatabases();

		Task<bool> TableExists(IDbConnection connection, string tableName);

		Task<bool> TablesExist(IDbConnection connection, System.Collections.Generic.List<string> tableNames);
	}
}
