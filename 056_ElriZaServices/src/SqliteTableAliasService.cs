using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    /// <summary>
    /// Table aliases from the local cache: rows of TableAlias (TableName, Alias, MatterType) for
    /// the matter's type (MatterList.Type), or for every type when MatterType is empty.
    /// </summary>
    public class SqliteTableAliasService : ITableAliasService
    {
        private const string TableName = "TableAlias";
        private readonly ISqliteService _sqliteService;
        private readonly ILogger _logger;

        public SqliteTableAliasService(ISqliteService sqliteService)
        {
            _logger = LoggerFactory.Create<SqliteTableAliasService>();
            _sqliteService = sqliteService;
        }

        public async Task<Dictionary<string, string>> GetAllTableNamesAndExactAliases(string matterId)
        {
            var aliases = new Dictionary<string, string>();
            try
            {
                using var connection = _sqliteService.ConnectToUserAndLeapDatabases();
                if (!await _sqliteService.TablesExist(connection, new List<string> { TableName, "MatterList" }))
                    return aliases;

                var rows = await connection.QueryAsync(
                    "SELECT a.TableName, a.Alias FROM TableAlias a WHERE IFNULL(a.MatterType, '') = '' " +
                    "OR a.MatterType = (SELECT m.Type FROM MatterList m WHERE m.MatterId = @matterId)",
                    new { matterId }).ConfigureAwait(false);
                foreach (var row in rows)
                {
                    string name = row.TableName;
                    string alias = row.Alias;
                    if (!string.IsNullOrWhiteSpace(name) && !string.IsNullOrWhiteSpace(alias))
                        aliases[name] = alias;
                }
            }
            catch (System.Exception ex)
            {
                _logger.Error(ex);
            }
            return aliases;
        }

        public async Task<Dictionary<string, string>> GetApplicableAliases(string matterId)
        {
            var all = await GetAllTableNamesAndExactAliases(matterId);
            var applicable = new Dictionary<string, string>();
            foreach (var pair in all)
            {
                var existingNameForAlias = all.Keys.FirstOrDefault(k => k == pair.Value);
                if (pair.Value.Contains(" ")
                    || pair.Value != Regex.Replace(pair.Key, @"\d+$", string.Empty)
                    || existingNameForAlias == null
                    || existingNameForAlias == pair.Key)
                {
                    applicable[pair.Key] = pair.Value;
                }
            }
            return applicable;
        }

        public async Task<IEnumerable<ILeapTable>> ReplaceTableNamesWithAliases(IEnumerable<ILeapTable> tableList, string matterId)
        {
            var aliases = await GetApplicableAliases(matterId);
            var tables = tableList.ToList();
            tables.ForEach(t => { if (t.TableName != null && aliases.TryGetValue(t.TableName, out var alias)) t.TableName = alias; });
            return tables;
        }

        public async Task<IEnumerable<TableInfo>> ReplaceTableNamesWithAliases(IEnumerable<TableInfo> tableInfoList, string matterId)
        {
            var aliases = await GetApplicableAliases(matterId);
            var tables = tableInfoList.ToList();
            tables.ForEach(t => { if (t.TableName != null && aliases.TryGetValue(t.TableName, out var alias)) t.TableName = alias; });
            return tables;
        }

        public async Task<IEnumerable<TableCardInfo>> ReplaceTableNamesWithAliases(IEnumerable<TableCardInfo> tableInfoList, string matterId)
        {
            var aliases = await GetApplicableAliases(matterId);
            var tables = tableInfoList.ToList();
            tables.ForEach(t => { if (t.Name != null && aliases.TryGetValue(t.Name, out var alias)) t.Name = alias; });
            return tables;
        }
    }
}
