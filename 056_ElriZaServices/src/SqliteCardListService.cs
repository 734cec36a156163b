/*
 * Loads, for one matter, the cards linked to it from a SQLite database and caches the list in
 * memory. GetMatterCardListForMatter checks that the CardList and MatterCards tables exist before
 * it runs a query. The query keeps one row per card and table pair. Each row becomes a DTO whose
 * substitution dictionary is built by CreateSubstitutionDictionary.
 */
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Extensions.Caching.Memory;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class SqliteCardListService : ISqliteCardListService
    {
        private readonly ISqliteService _sqliteService;
        private readonly ILogger _logger;
        private readonly IMemoryCache _memoryCache;

        private const string TableName = "CardList";
        private const string MatterCardsTableName = "MatterCards";
        private const string TableTableName = "`Table`";
        /// <summary>
        /// The key holds both the matter id and the last write time, so a new write time gives a
        /// new key instead of a hit on the older entry.
        /// </summary>
        private const string MatterCardListCacheKey = "SqliteMatterCardList_{0}_{1}";

        public SqliteCardListService(ISqliteService sqliteService, IMemoryCache memoryCache)
        {
            this._logger = LoggerFactory.Create<SchemaApiService>();
            this._sqliteService = sqliteService;
            _memoryCache = memoryCache;
        }

        public async Task<List<MatterCardListDTO>> GetMatterCardListForMatter(string matterId, string lastWriteTime)
        {
            // For example, matter "M1" with time "T" gives "SqliteMatterCardList_M1_T".
            string cacheKey = string.Format(MatterCardListCacheKey, matterId, lastWriteTime);
            // The lambda runs only when the key is not already cached, and 30 is passed to
            // CacheUtils as its expiry argument.
            return await CacheUtils.GetOrSetInMemoryCache(_memoryCache, cacheKey, async () =>
            {
                var matterCards = new List<MatterCardListDTO>();

                try
                {
                    using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
                    {
                        var requiredTables = new List<string> { TableName, MatterCardsTableName };
                        // Only these two tables are checked. If either is missing, no query runs
                        // and the list stays empty.
                        var tablesExists = await _sqliteService.TablesExist(connection, requiredTables);

                        if (tablesExists)
                        {
                            // The filter keeps one matter, and ROW_NUMBER numbers rows within each
                            // CardId and TableId pair. Keeping rn = 1 drops duplicates: two
                            // MatterCards rows for card A and table 5 return one row. Because of
                            // the LEFT JOIN, a substitution id with no matching Table row yields a
                            // null SubstitutionJSName.
                            string query = @$"WITH RankedResults AS (
                                                SELECT
                                                    MC.MatterId, 
                                                    C.CardId, 
                                                    MC.TableId, 
                                                    MC.SubstitutionTableId, 
                                                    T.JSName AS SubstitutionJSName,
                                                    ROW_NUMBER() OVER(PARTITION BY C.CardId, MC.TableId ORDER BY MC.MatterId) AS rn
                                                FROM CardList C
                                                JOIN MatterCards MC ON C.CardId = MC.CardId
                                                LEFT JOIN `Table` T ON MC.SubstitutionTableId = T.RecordId
                                                WHERE MC.MatterId = @MatterId
                                            )
                                            SELECT MatterId, CardId, TableId, SubstitutionTableId, SubstitutionJSName
                                            FROM RankedResults
                                            WHERE rn = 1;";

                            var result = await connection.QueryAsync<dynamic>(query, new { MatterId = matterId }).ConfigureAwait(false);

                            if (result != null && result.Any())
                            {
                                // The rows are dynamic, so the column names are resolved at run
                                // time, and CardId is stored as RecordId.
                                matterCards.AddRange(result.Select(item => new MatterCardListDTO
                                {
                                    MatterId = item.MatterId,
                                    RecordId = item.CardId,
                                    Table_TableId= item.TableId,
                                    Substitution = CreateSubstitutionDictionary(item.SubstitutionTableId, item.SubstitutionJSName)
                                }));
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // Errors are logged, not rethrown, so the caller gets an empty list instead of
                    // an exception.
                    _logger.Error(ex);
                }

                return matterCards;
            }, 30);
        }

        private Dictionary<string, string> CreateSubstitutionDictionary(string substitutionTableId, string substitutionJSName)
        {
            // This covers cards with no substitution and unmatched LEFT JOIN rows.
            if (string.IsNullOrWhiteSpace(substitutionTableId) || string.IsNullOrWhiteSpace(substitutionJSName))
            {
                return new Dictionary<string, string>();
            }

            // Two plural table names are mapped to singular keys, and any other name passes
            // through unchanged.
            var fixedJSName = substitutionJSName switch
            {
                "OtherSidesInsurer" => "OtherSideInsurer",
                "OtherSidesSolicitor" => "OtherSideSolicitor",
                _ => substitutionJSName
            };

            // For example, ("42", "OtherSidesInsurer") gives {"OtherSideInsurer": "42"}.
            return new Dictionary<string, string>
            {
                { fixedJSName, substitutionTableId }
            };
        }
    }
}
