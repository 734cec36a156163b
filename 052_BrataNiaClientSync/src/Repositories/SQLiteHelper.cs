using System;
using System.Data.Common;
using System.Data.SQLite;
using Dapper;
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Repositories
{
    public static class SQLiteHelper
    {
        /// <summary>
        /// A new SQLite file reports user_version 0, so RequireUpdate stays true until
        /// SetUserDatabaseVersion has stored 13.
        /// </summary>
        private const int CurrentVersion = 13;

        private const string CipherLicenseQuery = "PRAGMA cipher_license = '<CIPHER_LICENSE_KEY>';";

        private static readonly DbProviderFactory Provider = DbProviderFactories.GetFactory("System.Data.SQLite");

        public static bool RequireUpdate(IContext context) { return GetUserDatabaseVersion(context) < CurrentVersion; }

        public static SQLiteConnection CreateConnection(string connectionString)
        {
            var conn = Provider.CreateConnection();

            try
            {
                conn.ConnectionString = connectionString;
                conn.ExecuteScalar(CipherLicenseQuery);
                return (SQLiteConnection)conn;
            }
            catch (Exception)
            {
                // On failure the connection is closed and the original exception is rethrown.
                conn.Close();
                throw;
            }
        }

        public static void SetUserDatabaseVersion(IContext context)
        {
            using (var conn = CreateConnection(GetUserDatabaseConnectionString(context)))
            {
                conn.Execute($@"PRAGMA user_version = {CurrentVersion};");
            }
        }

        public static string GetUserDatabaseConnectionString(IContext context)
        {
            // The password joins LastLogin.InstanceId with a fixed suffix, so the file opens only
            // with the same instance id.
            var sqlConnectionBuilder = new SQLiteConnectionStringBuilder("Data Source=" + context.Storage.UserDatabasePath)
            {
                Password = context.LastLogin.InstanceId + "<DATABASE_PASSWORD_SUFFIX>"
            };
            return sqlConnectionBuilder.ToString();
        }

        private static int GetUserDatabaseVersion(IContext context)
        {
            using (var conn = CreateConnection(GetUserDatabaseConnectionString(context)))
            {
                return conn.ExecuteScalar<int>(@"PRAGMA user_version;");
            }
        }
    }
}
