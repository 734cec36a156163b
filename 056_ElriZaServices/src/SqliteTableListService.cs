/*
 * Reads the table definitions and their table version from a SQLite connection supplied by an
 * injected service, using Dapper queries. The table list is built inside a factory passed to the
 * memory-cache helper under one fixed key, so reuse of a stored list depends on that helper. The
 * version query runs fresh on each call. Both methods log and swallow exceptions, and fall back to
 * an empty list or an empty string.
 */
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Extensions.Caching.Memory;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class SqliteTableListService : ISqliteTableListService
    {
        /// <summary>
        /// The name is backtick-quoted because TABLE is an SQL keyword. TableExists receives it
        /// with the quotes, while GetTableVersion strips them to match the stored name.
        /// </summary>
        private const string TableName = "`Table`";
        private const string TableVersionName = "TableVersion";
        private const string TableListCacheKey = "SqliteTableList";

        private readonly ISqliteService _sqliteService;
        private readonly ILogger _logger;
        private readonly IMemoryCache _memoryCache;

        public SqliteTableListService(ISqliteService sqliteService, IMemoryCache memoryCache)
        {
            _logger = LoggerFactory.Create<SqliteTableListService>();
            _sqliteService = sqliteService;
            _memoryCache = memoryCache;
        }

        public async Task<List<TableListDTO>> GetTableList()
        {
            // The factory catches its own exceptions, so a failed query yields an empty list
            // instead of an exception.
            return await CacheUtils.GetOrSetInMemoryCache(_memoryCache, TableListCacheKey, async () =>
            {
                var stopwatch = Stopwatch.StartNew();
                var tables = new List<TableListDTO>();
                try
                {
                    using var connection = _sqliteService.ConnectToUserAndLeapDatabases();
                    if (await _sqliteService.TableExists(connection, TableName))
                    {
                        var query = @"SELECT * FROM `Table`";

                        var dynamicTables = await connection.QueryAsync<dynamic>(query).ConfigureAwait(false);
                        if (dynamicTables != null && dynamicTables.Any())
                        {
                            // SQLite stores the flag columns as numbers, which Convert.ToBoolean
                            // turns into booleans: 1 becomes true and 0 becomes false. The other
                            // columns are copied as the dynamic rows return them.
                            tables.AddRange(dynamicTables.Select(item => new TableListDTO
                            {
                                TableId = item.RecordId,
                                Name = item.Name,
                                DocName = item.DocName,
                                JsName = item.JSName,
                                BasedOnCard = System.Convert.ToBoolean(item.BasedOnCard),
                                LegalRates = System.Convert.ToBoolean(item.LegalRates),
                                APITable = System.Convert.ToBoolean(item.APITable),
                                Singleton = System.Convert.ToBoolean(item.Singleton),
                                TableType = item.TableType,
                                ApiSchema = item.ApiSchema
                            }));
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
                // Timing and the debug entry sit after the try block, so they are logged even when
                // the query threw.
                stopwatch.Stop();
                _logger.AddMethodName("GetTableList")
                        .AddElapsedMilliseconds(stopwatch.ElapsedMilliseconds)
                        .Debug("Success");
                return tables;
            }, 30);
        }

        public async Task<string> GetTableVersion()
        {
            // The empty string is returned if the version table is missing, no row matches, or an
            // error occurs.
            var version = string.Empty;
            try
            {
                using var connection = _sqliteService.ConnectToUserAndLeapDatabases();
                if (await _sqliteService.TableExists(connection, TableVersionName))
                {
                    var query = @"SELECT TableVersion FROM TableVersion WHERE TableName = @TableName";

                    // The backticks are removed, so the parameter is the plain word Table and
                    // matches the value stored in the TableName column.
                    var dynamicResult = await connection.QueryAsync<string>(query, new { TableName = TableName.Replace("`", "") }).ConfigureAwait(false);
                    if (dynamicResult != null && dynamicResult.Any())
                    {
                        // Only the first matching row's version is used, even if several rows
                        // match.
                        version = dynamicResult.FirstOrDefault();
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return version;
        }
    }
}
