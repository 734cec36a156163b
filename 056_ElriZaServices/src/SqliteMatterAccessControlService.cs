/*
 * Reads the MatterAccessControl table through the connection from ConnectToUserAndLeapDatabases.
 * It groups the rows into a map from matter id to that matter's allowed additional staff ids. A
 * missing table, an empty table or any error gives an empty map, and errors are logged.
 */
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class SqliteMatterAccessControlService : ISqliteMatterAccessControlService
    {
        private const string TableName = "MatterAccessControl";
        private readonly ISqliteService _sqliteService;
        private readonly ILogger _logger;

        public SqliteMatterAccessControlService(ISqliteService sqliteService)
        {
            _logger = LoggerFactory.Create<ISqliteMatterAccessControlService>();
            _sqliteService = sqliteService;
        }

        public async Task<Dictionary<string, List<string>>> GetAllowedAdditionalStaffIdsByMatterId()
        {
            var result = new Dictionary<string, List<string>>();
            try
            {
                using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
                {
                    // Checking first turns a missing table into an empty result rather than a
                    // query error.
                    if (await _sqliteService.TableExists(connection, TableName))
                    {
                        var sql = "SELECT * FROM MatterAccessControl";
                        var rows = await connection.QueryAsync(sql).ConfigureAwait(false);
                        if (rows != null && rows.Any())
                        {
                            // Example: rows (M1,S1), (M1,S2), (M2,S3) give {M1: [S1, S2], M2:
                            // [S3]}, with staff ids in the order the rows came back.
                            result =
                            rows.GroupBy(item => (string)item.MatterId)
                            .ToDictionary(group => group.Key,
                            group => group.Select(item => (string)item.AllowedAdditionalStaffId).ToList());
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return result;
        }
    }
}
