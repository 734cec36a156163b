/*
 * Assembles the list of tables available for the current matter by querying the RenraRia service
 * with the current auth token and the ids held in the matter context. GetZendaLio builds on
 * GetLeapBasicTables and adds API tables, legal-rate tables and two locally built tables. Both
 * methods pass their lists through FilterAndSortTables. GetLeapBasicTables fetches every required
 * table in one query, then walks the matter's definable tables and cards, giving each instance its
 * own file order, numbered name and card ids through AddMatterContextTable. Failures are logged
 * rather than thrown, so callers receive whatever list had been built.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.RenraRia;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class RenraRiaTableService : IRenraRiaTableService, IZendaLioervice
    {
        /// <summary>
        /// Table id requested by GetDefaultTable.
        /// </summary>
        private const string DEFAULTFILE_TABLEID = "-3";

        private readonly IRenraRiaService _renraRiaService;
        private readonly ITokenService _tokenService;
        private readonly ILogger _logger;
        private readonly IMatterContextService _matterContextService;
        private readonly IRequiredTablesService _requiredTablesService;

        public RenraRiaTableService(IRenraRiaService renraRiaService, ITokenService tokenService, IMatterContextService matterContextService, IRequiredTablesService requiredTablesService)
        {
            // The logger is created here rather than injected, so each instance gets its own
            // logger for this type.
            _logger = LoggerFactory.Create<RenraRiaTableService>();
            _renraRiaService = renraRiaService;
            _tokenService = tokenService;
            _matterContextService = matterContextService;
            _requiredTablesService = requiredTablesService;
        }
        
        public ILeapTable GetDefaultTable(bool contentDevelopmentEnabled)
        {
            // RunSync blocks the calling thread until the remote request finishes, so this method
            // stays synchronous for its callers.
            var table = AsyncUtil.RunSync(async () => await _renraRiaService.GetTableWithFields(_tokenService.CurrentToken.AuthToken, DEFAULTFILE_TABLEID, true));
            // The default table is always reported as the first file instance.
            table.FileOrder = "1";
            return table;
        }

        public async Task<List<ILeapTable>> GetLeapApiTables(string matterId, bool contentDevelopmentEnabled)
        {
            var tablesQueryRequest = new TablesQueryRequest
            {
                APITablesRequired = true
            };

            // Only the APITablesRequired flag is set, so this returns just the API tables and is
            // not filtered or sorted.
            return await _renraRiaService.TablesQuery(_tokenService.CurrentToken.AuthToken, tablesQueryRequest);
        }

        public async Task<List<ILeapTable>> GetZendaLio(string matterId, bool contentDevelopmentEnabled, TablesFilter filter)
        {
            _logger.Debug("GetZendaLio begin");
            List<ILeapTable> result = new List<ILeapTable>();
            {
                try
                {
                    // 1) Load basic tables
                    result.AddRange(await GetLeapBasicTables(matterId, contentDevelopmentEnabled, null, filter));

                    // 2) Load API Tables
                    result.AddRange(await _renraRiaService.TablesQuery(_tokenService.CurrentToken.AuthToken,
                        new TablesQueryRequest
                        {
                            APITablesRequired = true
                        }));

                    // 3) Load Legal Rates Tables
                    result.AddRange(await _renraRiaService.TablesQuery(_tokenService.CurrentToken.AuthToken,
                        new TablesQueryRequest
                        {
                            LegalRatesRequired = true
                        }));

                    // 4) Load Custom Fields Table
                    result.Add(new LocalCustomFieldsTable());
                    
                    // 5) Load criticalDates Table
                    result.Add(new LocalCriticalDatesTable(matterId));

                    // Filtering uses the matter's card and definable ids, as for the basic tables.
                    var matterContext = _matterContextService.MatterContext;
                    // If the matter context is null, both id lists are null, and a
                    // BookMarkFieldsOnly filter then removes every table.
                    result = FilterAndSortTables(result, filter, matterContext?.MatterCards.Select(t => t.Id).ToList(), matterContext?.DefinableTables.Select(t => t.Id).ToList());
                }
                catch (Exception e)
                {
                    // On failure, result keeps the tables added before the exception, and they are
                    // neither filtered nor sorted.
                    _logger.Error(e);
                }
            }

            _logger.Debug("GetZendaLio end");

            return result;
        }

        public async Task<List<ILeapTable>> GetLeapBasicTables(string matterId, bool contentDevelopmentEnabled, List<ICardRelation> cardRelations, TablesFilter filter)
        {
            _logger.Debug("GetLeapBasicTables begin");
            List<ILeapTable> result = new List<ILeapTable>();
            {
                try
                {
                    // store all the tableIds and MatterCardIds for the matter
                    var allRequiredTableIds = new List<string>();

                    // 1) Load standard tables 
                    var matterContext = _matterContextService.MatterContext;
                    // A missing context is thrown and then caught below, so the method logs the
                    // error and returns an empty list.
                    if(_matterContextService.MatterContext == null)
                    {
                        throw new Exception($"{nameof(GetZendaLio)} : MatterContext is null");
                    }

                    var matterCardIds = matterContext.MatterCards.Select(t => t.Id).ToList();
                    allRequiredTableIds.AddRange(matterCardIds);

                    var definableTableIds = matterContext.DefinableTables.Select(t => t.Id).ToList();
                    allRequiredTableIds.AddRange(definableTableIds);

                    var emptyCardRoleTableIds = matterContext.EmptyCardRoles.Select(t => t.TableId).ToList();
                    allRequiredTableIds.AddRange(emptyCardRoleTableIds);

                    var emptyDefinableTableRoles = matterContext.EmptyDefinableTables.Select(t => t.TableId).ToList();
                    allRequiredTableIds.AddRange(emptyDefinableTableRoles);

                    // Scheme tables depend on the matter type and state, so they are fetched from
                    // the service rather than read from the context.
                    var schemaTableIds = await _renraRiaService.GetAllMatterSchemeTableIds(_tokenService.CurrentToken.AuthToken, matterContext.Matter.MatterTypeId, matterContext.Matter.State);
                    allRequiredTableIds.AddRange(schemaTableIds);

                    var requiredLeapTableIds = _requiredTablesService.GetRequiredTablesList();
                    allRequiredTableIds.AddRange(requiredLeapTableIds);

                    // Ids from the sources can overlap, for example a card table that is also
                    // required by the scheme, so duplicates are removed and each table is
                    // requested once.
                    allRequiredTableIds = allRequiredTableIds.Distinct().ToList();

                    // The tables from this single query are the pool that AddMatterContextTable
                    // reuses or copies before it fetches anything on its own.
                    result.AddRange(await _renraRiaService.TablesQuery(_tokenService.CurrentToken.AuthToken, new TablesQueryRequest { IdList = allRequiredTableIds }));

                    var substitutions = GetSubstitutions(matterContext.Matter.Substitution);
                    
                    foreach (var definableTable in matterContext.DefinableTables)
                    {
                        // When two definable tables share a TableId, every instance gets a
                        // numbered name, including the one with file order 1.
                        var matterHasMoreThanOneInstance = matterContext.DefinableTables.Count(dt => dt.TableId == definableTable.TableId) > 1;
                        await AddMatterContextTable(result, definableTable.TableId, definableTable.FileOrder, matterHasMoreThanOneInstance);
                        // A substitute table is added with the same file order as the original, so
                        // it lines up with the instance it replaces.
                        if (substitutions.ContainsKey(definableTable.TableId))
                        {
                            await AddMatterContextTable(result, substitutions[definableTable.TableId], definableTable.FileOrder, matterHasMoreThanOneInstance);
                        }
                    }

                    foreach (var matterCard in matterContext.MatterCards)
                    {
                        var matterHasMoreThanOneInstance = matterContext.MatterCards.Count(mc => mc.TableId == matterCard.TableId) > 1;
                        // Cards pass their own Id and MatterCardId, so each card instance becomes
                        // a distinct table entry even when several share a TableId.
                        await AddMatterContextTable(result, matterCard.TableId, matterCard.FileOrder, matterHasMoreThanOneInstance, matterCard.Id, matterCard.MatterCardId);
                        if (substitutions.ContainsKey(matterCard.TableId))
                        {
                            await AddMatterContextTable(result, substitutions[matterCard.TableId], matterCard.FileOrder, matterHasMoreThanOneInstance, matterCard.Id, matterCard.MatterCardId);
                        }
                    }

                    // Basic tables are filtered with the ids of the context's cards and definable
                    // tables, the same lists that GetZendaLio passes.
                    result = FilterAndSortTables(result, filter, matterCardIds, definableTableIds);
                }
                catch (Exception e)
                {
                    _logger.Error(e);
                }
            }

            _logger.Debug("GetLeapBasicTables end");

            return result;
        }

        public Task<List<ICardRelation>> GetCardRelations(List<ICardRelation> cardRelations, string matterId)
        {
            List<ICardRelation> result = new List<ICardRelation>();
            try
            {
                // The relations come only from the matter context, and the work is synchronous and
                // wrapped in a completed task; on error, an empty list is returned.
                result = new CardRelationsService().ParseViaMatterContext(_matterContextService.MatterContext);
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return Task.FromResult(result);
        }

        /// <summary>
        /// Each enabled flag narrows the list in turn, so the flags combine as AND; filter is
        /// dereferenced unconditionally and must not be null.
        /// </summary>
        private List<ILeapTable> FilterAndSortTables(List<ILeapTable> result, TablesFilter filter, List<string> matterCardIds = null, List<string> definableTableIds = null)
        {
            //Apply filtering
            if (filter.CardBasedTablesOnly)
            {
                result = result.Where(t => t.TableType.Equals(RenraRia.ContentConstants.CardBasedTableType)).ToList();
            }

            if (filter.BookMarkFieldsOnly)
            {
                // Because && binds tighter than ||, a table is kept when its Id is in either
                // non-null list; with both lists null, nothing is kept.
                result = result.Where(t => matterCardIds != null && matterCardIds.Contains(t.Id) || definableTableIds != null && definableTableIds.Contains(t.Id)).ToList();
            }

            if (filter.NonSingletonOnly)
            {
                result = result.Where(t=> t.IsSingleton == false).ToList();
            }

            if (filter.UniqueTablesOnly)
            {
                // FileOrder is compared as a string, so only tables set to exactly "1" remain.
                result = result.Where(t=> t.FileOrder.Equals("1")).ToList();
            }

            if (filter.ApiTablesOnly)
            {
                result = result.Where(t=> t.ApiTable == true).ToList();
            }

            //Sort Table Names
            result.Sort((x, y) => x.TableName.CompareTo(y.TableName));

            // Tables are sorted by TableName with string.CompareTo, which uses the current
            // culture's comparison.
            return result;
        }

        /// <summary>
        /// Maps fixed original table ids to the substitute table ids held on the matter, and skips
        /// any value that is blank or "0".
        /// </summary>
        private Dictionary<string, string> GetSubstitutions(SubstitutionDTO substitutionDTO)
        {
            Dictionary<string, string> substitutions = new Dictionary<string, string>();

            if (!string.IsNullOrWhiteSpace(substitutionDTO.Client) && !substitutionDTO.Client.Equals("0"))
            {
                substitutions.Add("3", substitutionDTO.Client);
            }

            if (!string.IsNullOrWhiteSpace(substitutionDTO.OtherSide) && !substitutionDTO.OtherSide.Equals("0"))
            {
                substitutions.Add("7", substitutionDTO.OtherSide);
            }

            if (!string.IsNullOrWhiteSpace(substitutionDTO.OtherSideSolicitor) && !substitutionDTO.OtherSideSolicitor.Equals("0"))
            {
                substitutions.Add("4", substitutionDTO.OtherSideSolicitor);
            }

            if (!string.IsNullOrWhiteSpace(substitutionDTO.OtherSideInsurer) && !substitutionDTO.OtherSideInsurer.Equals("0"))
            {
                substitutions.Add("193", substitutionDTO.OtherSideInsurer);
            }

            return substitutions;
        }

        /// <summary>
        /// Takes off the old " {FileOrder}" suffix before adding the new one. For example, "Name 2"
        /// with FileOrder "2", moved to order 1 with a single instance, becomes "Name" with
        /// FileOrder "1"; with two instances it becomes "Name 1".
        /// </summary>
        private void SetTableFileOrder(ILeapTable table, int fileOrder, bool matterHasMoreThanOneInstance)
        {
            if (table.TableName.EndsWith($" {table.FileOrder}"))
            {
                table.TableName = table.TableName.Replace($" {table.FileOrder}", "");
            }
            if (fileOrder > 1 | matterHasMoreThanOneInstance)
            {
                table.TableName += $" {fileOrder}";
            }
            table.FileOrder = fileOrder.ToString();
        }

        private async Task AddSubstituteTable(List<ILeapTable> tables, string tableId, string substituteTableId)
        {
            var substituteTables = tables.Where(t => t.Id == substituteTableId).ToList();
            var originalTables = tables.Where(t => t.Id == tableId).ToList();

            if (substituteTables.Count == 0)
            {
                var table = await _renraRiaService.GetTable(_tokenService.CurrentToken.AuthToken, substituteTableId, true);
                if (table != null && table.Id != null)
                {
                    foreach (var originalTable in originalTables)
                    {
                        var newTable = table.Copy();
                        SetTableFileOrder(newTable, int.Parse(originalTable.FileOrder), originalTables.Count > 1);
                        tables.Add(newTable);
                    }
                }
                else
                {
                    _logger.Debug($"Table {substituteTableId} not found.");
                }
            }
            else
            {
                var substituteTableFileOrderList = substituteTables.Select(t => t.FileOrder).ToList();
                var originalTableFileOrderList = originalTables.Select(t => t.FileOrder).ToList();

                var missingOrders = substituteTableFileOrderList.Except(originalTableFileOrderList).ToList();
                foreach (var fileOrder in missingOrders)
                {
                    var table = originalTables[0].Copy();
                    SetTableFileOrder(table, int.Parse(fileOrder), originalTables.Count > 1);
                    tables.Add(table);
                }
            }
        }

        /// <summary>
        /// A blank argument leaves the existing id in place, so definable tables, which pass none,
        /// keep whatever card ids they already had.
        /// </summary>
        private void SetCardIds(ILeapTable table, string cardId = null, string matterCardId = null)
        {
            if (!string.IsNullOrWhiteSpace(cardId))
            {
                table.CardId = cardId;
            }

            if (!string.IsNullOrWhiteSpace(matterCardId))
            {
                table.MatterCardId = matterCardId;
            }
        }

        /// <summary>
        /// Adds or updates the entry for one table instance, which is identified by table id plus
        /// matter card id. Nothing happens if that pair is already present.
        /// </summary>
        private async Task AddMatterContextTable(List<ILeapTable> tables, string tableId, int fileOrder, bool matterHasMoreThanOneInstance, string cardId = null, string matterCardId = null)
        {
            if (tables.Where(t => t.Id == tableId && t.MatterCardId == matterCardId).FirstOrDefault() == null)
            {
                var tableExists = tables.Where(t => t.Id == tableId).FirstOrDefault();
                if (tableExists != null)
                {
                    // An existing entry is reused in place when its order already matches or is
                    // still "0". For example, a queried table at "0" given order 1 becomes order
                    // 1; a second card at order 2 then finds that entry at "1" and gets a copy.
                    if (tableExists.FileOrder == fileOrder.ToString() || tableExists.FileOrder == "0")
                    {
                        // eg when the File table is added by default
                        SetTableFileOrder(tableExists, fileOrder, matterHasMoreThanOneInstance);
                        SetCardIds(tableExists, cardId, matterCardId);
                    }
                    else
                    {
                        var newTable = tableExists.Copy();
                        SetTableFileOrder(newTable, fileOrder, matterHasMoreThanOneInstance);
                        SetCardIds(newTable, cardId, matterCardId);
                        tables.Add(newTable);
                    }
                }
                else
                {
                    // Only tables that were not in the initial query are fetched one by one; a
                    // response without an Id is dropped and never added.
                    var table = await _renraRiaService.GetTableWithFields(_tokenService.CurrentToken.AuthToken, tableId, true);
                    if (table.Id != null)
                    {
                        SetTableFileOrder(table, fileOrder, matterHasMoreThanOneInstance);
                        SetCardIds(table, cardId, matterCardId);
                        tables.Add(table);
                    }
                }
            }
        }
    }
}
