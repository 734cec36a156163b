/*
 * Builds lists of ILeapTable objects for a matter from several sources: card-based tables,
 * definable tables in the matter XML, required tables, API tables, legal-rates tables and two
 * local tables. Each public entry point gathers these sources and sends each table id through
 * AddLeapLocalTable, mostly several at once via Task.WhenAll. Those calls share one list under a
 * lock and skip any table whose Id and FileOrder are already present. CreateLocalLeapTable finds
 * the matching SQLite table-list row, and SetDetailsFromSqliteTable fills in names, the API
 * schema, the table XML, the download and delete state and the API fields. After gathering,
 * filters are applied, tables sharing an Id get their FileOrder appended to their names, and
 * GetZendaLio also applies aliases.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using ElriZa.Utilities.Extensions;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public partial class ZendaLioervice : INordeDorTableService
    {
        /// <summary>
        /// Cached default-file table, filled lazily by GetDefaultTable.
        /// </summary>
        private ILeapTable _DefaultFileTable;
        /// <summary>
        /// Only the first successful call creates the table, so later calls return the cached one
        /// whatever contentDevelopmentEnabled they pass. If creation yields null, the field stays
        /// null and the next call tries again.
        /// </summary>
        public ILeapTable GetDefaultTable(bool contentDevelopmentEnabled)
        {
            if (_DefaultFileTable == null)
            {
                // Result blocks the caller until the async creation finishes; the table uses file
                // order "1" and empty card ids.
                _DefaultFileTable = CreateLocalLeapTable(DEFAULTFILE_TABLEID, "1", string.Empty, string.Empty, contentDevelopmentEnabled).Result;
            }
            return _DefaultFileTable;
        }
    }

    public partial class ZendaLioervice : IZendaLioervice
    {
        // -3 is Default File
        private const string DEFAULTFILE_TABLEID = "-3";
        private readonly ILogger _logger;
        private readonly ICardService _cardService;
        private readonly ILeapPathService _leapPathService;
        private readonly ITableAliasService _tableAliasService;
        private readonly IRequiredTablesService _requiredTablesService;
        private readonly ISqliteTableListService _sqliteTableListService;
        public ZendaLioervice(ILeapPathService leapPathService,
                ICardService cardService,
                ITableAliasService tableAliasService,
                IRequiredTablesService requiredTablesService,
                ISqliteTableListService sqliteTableListService
                )
        {
            _logger = LoggerFactory.Create<ZendaLioervice>();
            _leapPathService = leapPathService;
            _cardService = cardService;
            _tableAliasService = tableAliasService;
            _requiredTablesService = requiredTablesService;
            _sqliteTableListService = sqliteTableListService;
        }

        /// <summary>
        /// Selects the rows flagged LegalRates and builds each one concurrently, all with file
        /// order "1", so a repeated id is added once. Returns an empty list when the table list is
        /// null or empty, and otherwise sorts by TableName.
        /// </summary>
        public async Task<List<ILeapTable>> GetLegalRatesTables(bool contentDevelopmentEnabled)
        {
            List<ILeapTable> zendaLio = new List<ILeapTable>();
            List<TableListDTO> tableList = await _sqliteTableListService.GetTableList();
            if (tableList != null && tableList.Any())
            {
                // Get the unique ids of the legal rates tables
                var uniques = tableList.Where(x => x.LegalRates == true).Select(x => x.TableId).ToList();
                if (uniques != null && uniques.Any())
                {
                    await Task.WhenAll(uniques.Select(tableId => AddLeapLocalTable(zendaLio, tableId, "1", string.Empty, string.Empty, contentDevelopmentEnabled)));
                }
            }
            return zendaLio.OrderBy(l => l.TableName).ToList();
        }

        public async Task<List<ILeapTable>> GetLeapApiTables(string matterId, bool contentDevelopmentEnabled)
        {
            List<ILeapTable> zendaLio = new List<ILeapTable>();
            List<TableListDTO> tableList = await _sqliteTableListService.GetTableList();
            if (tableList != null && tableList.Any())
            {
                // Get the unique ids from APIdata
                var uniques = tableList.Where(x => x.APITable == true || x.TableType == "APITable").Select(x => x.TableId).ToList();
                if (uniques != null && uniques.Any())
                {
                    await Task.WhenAll(uniques.Select(tableId => AddLeapLocalTable(zendaLio, tableId, "1", string.Empty, string.Empty, contentDevelopmentEnabled)));
                }
            }
            return zendaLio.OrderBy(l => l.TableName).ToList();
        }
        /// <summary>
        /// Runs card tables first, then definable and required tables concurrently, then API and
        /// legal-rates tables and the two local tables, unless the filter stops earlier. The result
        /// is filtered, numbered and aliased.
        /// </summary>
        public async Task<List<ILeapTable>> GetZendaLio(string matterId, bool contentDevelopmentEnabled, TablesFilter filter)
        {
            var requiredTables = _requiredTablesService.GetRequiredTablesList();

            var zendaLio = new List<ILeapTable>();
            var path = _leapPathService.MatterXmlPath(matterId);
            XElement matterXml = XMLUtil.LoadXMLFile(path);

            var cardListXml = await _cardService.CreateCardList(matterId);
            if (cardListXml != null)
            {
                // Table_TableId and DisplaySequence are read with Value directly, while
                // MatterCardId and RecordId may be absent and become null. DisplaySequence becomes
                // the file order, so one table used by two cards yields two entries.
                await Task.WhenAll(cardListXml.Elements().Select(cardXml => AddLeapLocalTable(zendaLio, cardXml.Element("Table_TableId").Value,
                    cardXml.Element("DisplaySequence").Value, cardXml.Element("MatterCardId")?.Value, cardXml.Element("RecordId")?.Value, contentDevelopmentEnabled)));
            }

            // With CardBasedTablesOnly, only the card tables gathered above reach the filters.
            if (!filter.CardBasedTablesOnly)
            {
                // Required tables use file order "1", so one already added from a card or
                // definable table with that order is skipped by the duplicate check.
                await Task.WhenAll(
                    matterXml.Element("DefinableTables").Elements().Select(definableTable =>
                        AddLeapLocalTable(zendaLio, definableTable.Element("DefinableTableId").Value, definableTable.Element("DisplaySequence").Value,
                            string.Empty, definableTable.Element("RecordId")?.Value, contentDevelopmentEnabled))
                    .Concat(requiredTables.Select(tableId =>
                        AddLeapLocalTable(zendaLio, tableId, "1", string.Empty, string.Empty, contentDevelopmentEnabled)))
                    );
                if (!filter.BookMarkFieldsOnly)
                {
                    // These lists are appended directly rather than through AddLeapLocalTable, so
                    // the Id and FileOrder check is not applied to them here.
                    var leapApiTables = await GetLeapApiTables(matterId, contentDevelopmentEnabled);
                    if (leapApiTables != null)
                    {
                        zendaLio.AddRange(leapApiTables);
                    }

                    var legalRatesTables = await GetLegalRatesTables(contentDevelopmentEnabled);
                    // Legal-rates tables whose Id is in the required list are dropped, because the
                    // required pass above already handled those ids.
                    legalRatesTables.RemoveAll(table => requiredTables.Contains(table.Id));
                    if (legalRatesTables != null)
                    {
                        zendaLio.AddRange(legalRatesTables);
                    }

                    // The custom-fields and critical-dates tables do not come from the SQLite list
                    // and are added on every call that reaches this point.
                    LocalCustomFieldsTable localCustomFieldsTable = new LocalCustomFieldsTable();
                    zendaLio.Add(localCustomFieldsTable);
                    var criticalDatesTable = new LocalCriticalDatesTable(matterId);
                    zendaLio.Add(criticalDatesTable);
                }
            }

            // Where is deferred, so filteredTables is re-evaluated over zendaLio each time it is
            // enumerated. The items are the same objects, so the renaming done in
            // NumberMultipleEntitiesTables carries into the alias step.
            IEnumerable<ILeapTable> filteredTables = zendaLio;
            if (filter.NonSingletonOnly)
            {
                filteredTables = filteredTables.Where(a => !a.IsSingleton);
            }
            if (filter.UniqueTablesOnly)
            {
                // Keeps only first instances: a card table with DisplaySequence "2" is dropped,
                // and its "1" sibling keeps its plain name because numbering runs afterwards.
                filteredTables = filteredTables.Where(a => a.FileOrder == "1");
            }

            NumberMultipleEntitiesTables(filteredTables);

            return (await _tableAliasService.ReplaceTableNamesWithAliases(filteredTables, matterId)).ToList();
        }

        /// <summary>
        /// Gathers the same card, definable and required tables as GetZendaLio, but no API,
        /// legal-rates or local tables. Results are sorted by name, and card relations are appended
        /// to cardRelations.
        /// </summary>
        public async Task<List<ILeapTable>> GetLeapBasicTables(string matterId, bool contentDevelopmentEnabled, List<ICardRelation> cardRelations, TablesFilter filter)
        {
            var requiredTables = _requiredTablesService.GetRequiredTablesList();

            var zendaLio = new List<ILeapTable>();
            var path = _leapPathService.MatterXmlPath(matterId);
            XElement matterXml = XMLUtil.LoadXMLFile(path);

            XElement cardListXml = await _cardService.CreateCardList(matterId);
            if (cardListXml != null)
            {
                await Task.WhenAll(cardListXml.Elements().Select(cardXml => AddLeapLocalTable(zendaLio, cardXml.Element("Table_TableId").Value,
                    cardXml.Element("DisplaySequence").Value, cardXml.Element("MatterCardId")?.Value, cardXml.Element("RecordId")?.Value, contentDevelopmentEnabled)));
            }

            // Select is lazy, so no required-table call starts until Task.WhenAll enumerates it.
            // With CardBasedTablesOnly the required tables are never added.
            var requiredTasks = requiredTables.Select(tableId => AddLeapLocalTable(zendaLio, tableId, "1", string.Empty, string.Empty, contentDevelopmentEnabled));
            if (!filter.CardBasedTablesOnly)
            {
                await Task.WhenAll(
                    matterXml.Element("DefinableTables").Elements().Select(definableTable =>
                        AddLeapLocalTable(zendaLio, definableTable.Element("DefinableTableId").Value, definableTable.Element("DisplaySequence").Value,
                            string.Empty, definableTable.Element("RecordId")?.Value, contentDevelopmentEnabled))
                    .Concat(requiredTasks));
            }

            IEnumerable<ILeapTable> filteredTables = zendaLio;
            if (filter.NonSingletonOnly)
            {
                filteredTables = filteredTables.Where(a => !a.IsSingleton);
            }
            if (filter.UniqueTablesOnly)
            {
                filteredTables = filteredTables.Where(a => a.FileOrder == "1");
            }

            NumberMultipleEntitiesTables(filteredTables);
            // Sorting after numbering keeps numbered siblings together, for example "Client 1"
            // before "Client 2".
            filteredTables = filteredTables.OrderBy(a => a.TableName);

            if (cardRelations == null)
            {
                cardRelations = new List<ICardRelation>();
            }
            // Relations are appended to the caller's list, and a new list created for a null
            // argument is lost to the caller. Unlike GetZendaLio, this method applies no
            // aliases.
            cardRelations.AddRange(GetCardRelations(cardListXml, matterXml));

            return filteredTables.ToList();
        }

        /// <summary>
        /// Groups tables by Id and appends the FileOrder to every name in a group with more than
        /// one member. For example, two "Client" tables with Id "12" and orders "1" and "2" become
        /// "Client 1" and "Client 2". Names are changed in place, so a second run on the same
        /// objects appends the order again.
        /// </summary>
        private void NumberMultipleEntitiesTables(IEnumerable<ILeapTable> zendaLio)
        {
            var multipleTables = zendaLio
                .GroupBy(a => a.Id)
                .Where(a => a.Count() > 1);

            foreach (var group in multipleTables)
            {
                foreach (var item in group)
                {
                    item.TableName = $"{item.TableName} {item.FileOrder}";
                }
            }
        }

        /// <summary>
        /// Uses a new CardRelationsService for each call and passes it the card list together with
        /// the matter's DefinableTables element.
        /// </summary>
        private List<CardRelation> GetCardRelations(XElement cardListXml, XElement matterXml)
        {
            var definedTablesService = new CardRelationsService();
            var definedTablesXml = matterXml.Element("DefinableTables");
            return definedTablesService.Parse(cardListXml, definedTablesXml);
        }

        private async Task AddLeapLocalTable(List<ILeapTable> zendaLio, string id, string fileOrder, string matterCardId, string cardId, bool contentDevelopmentEnabled)
        {
            // A blank or whitespace order becomes "1", the same key the required, API and
            // legal-rates tables use.
            if (string.IsNullOrWhiteSpace(fileOrder))
            {
                fileOrder = "1";
            }

            // The duplicate check and the later Add are separated by an await, and callers run
            // many of these at once through Task.WhenAll, so the list is accessed under a lock
            // and the check is repeated before the Add.
            bool exists;
            lock (zendaLio)
            {
                exists = zendaLio.FirstOrDefault(l => l.Id == id && l.FileOrder == fileOrder) != null;
            }
            if (!exists)
            {
                var table = await CreateLocalLeapTable(id, fileOrder, matterCardId, cardId, contentDevelopmentEnabled);
                // A null result means id "-1", no matching row, or an exception before
                // construction; in each case nothing is added.
                if (table != null)
                {
                    lock (zendaLio)
                    {
                        if (zendaLio.FirstOrDefault(l => l.Id == id && l.FileOrder == fileOrder) == null)
                        {
                            zendaLio.Add(table);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns null for id "-1", for an id missing from the table list, or when fetching the
        /// list throws. The exception is logged, not rethrown. If SetDetailsFromSqliteTable throws,
        /// the table has already been assigned, so a partly filled table is returned.
        /// </summary>
        private async Task<LocalLeapTable> CreateLocalLeapTable(string id, string fileOrder, string matterCardId, string cardId, bool contentDevelopmentEnabled)
        {
            LocalLeapTable localLeapTable = null;

            //Case: Group
            //Some cards have the Type of Table attribute but a blank table id, these cannot be processed. 
            //Checking is required before this function is called to not make a group table
            if (id == "-1")
            {
                return null;
            }

            try
            {
                // The table list is requested again for every table created, one call per id.
                var tableList = await _sqliteTableListService.GetTableList();
                if (tableList != null && tableList.Any())
                {
                    var sqlTable = tableList?.FirstOrDefault(x => x.TableId == id);
                    if (sqlTable != null)
                    {
                        localLeapTable = new LocalLeapTable
                        {
                            Id = id,
                            FileOrder = fileOrder,
                            MatterCardId = matterCardId,
                            CardId = cardId
                        };
                        await SetDetailsFromSqliteTable(sqlTable, localLeapTable, contentDevelopmentEnabled);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return localLeapTable;
        }

        /// <summary>
        /// Prefers a non-blank Version child element and falls back to a Version attribute. Returns
        /// null when neither is present.
        /// </summary>
        private string GetVersion(XElement xml)
        {
            if (!string.IsNullOrWhiteSpace(xml.Element("Version")?.Value))
            {
                return xml.Element("Version")?.Value;
            }
            else
            {
                return xml.Attribute("Version")?.Value;
            }
        }

        /// <summary>
        /// Copies the row's fields first, then parses the API schema for API tables, and then loads
        /// the table XML. From that XML it sets download and delete state and, for API tables,
        /// builds the Fields array.
        /// </summary>
        private async Task SetDetailsFromSqliteTable(TableListDTO sqlTable, LocalLeapTable localLeapTable, bool contentDevelopmentEnabled, bool performVersionCheck = true)
        {
            localLeapTable.JSName = sqlTable.JsName;
            localLeapTable.DocName = sqlTable.DocName;
            localLeapTable.BasedOnCard = sqlTable.BasedOnCard;
            localLeapTable.TableName = sqlTable.Name;
            localLeapTable.TableType = sqlTable.TableType;
            // ClassName is taken from JsName as well, not from a separate column.
            localLeapTable.ClassName = sqlTable.JsName;
            localLeapTable.IsSingleton = sqlTable.Singleton;
            localLeapTable.IsBasedOnCard = sqlTable.BasedOnCard;
            // Only used for finding the API Table later,
            // There is a chance that the table name selected could be changed using Table Aliases
            localLeapTable.BasicTableName = localLeapTable.TableName;

            if (localLeapTable.TableType == "APITable")
            {
                localLeapTable.ApiTable = true;
                if (!string.IsNullOrWhiteSpace(sqlTable.ApiSchema))
                {
                    var apiSchema = sqlTable.ApiSchema;
                    // The schema may be stored as Base64 or as plain JSON. JSchema.Parse throws on
                    // invalid JSON, and CreateLocalLeapTable catches that.
                    if (apiSchema.IsBase64())
                    {
                        apiSchema = apiSchema.Base64Decode();
                    }
                    localLeapTable.ApiSchema = Newtonsoft.Json.Schema.JSchema.Parse(apiSchema);
                }
            }

            // The path depends on contentDevelopmentEnabled, so the same id can load a different
            // file in each mode.
            var path = _leapPathService.TableXmlPath(localLeapTable.Id, contentDevelopmentEnabled);
            XElement table = XMLUtil.LoadXMLFile(path);
            // Without a table XML, IsDownloaded and IsDeletedTable keep their defaults and no
            // fields are built.
            if (table != null)
            {
                localLeapTable.TableXml = table;
                if (performVersionCheck)
                {
                    // Version Check
                    var xmlVersion = GetVersion(table);
                    var sqlVersion = await _sqliteTableListService.GetTableVersion();

                    // Only the second dot-separated part is compared. For example, "3.17.2" and
                    // "4.17" both give "17" and count as downloaded, while "17" gives an empty
                    // part and never matches.
                    var xmlSecondPart = GetSecondPartFromVersion(xmlVersion);
                    var sqlSecondPart = GetSecondPartFromVersion(sqlVersion);

                    if (!string.IsNullOrWhiteSpace(xmlSecondPart)
                        && !string.IsNullOrWhiteSpace(sqlSecondPart)
                        && xmlSecondPart == sqlSecondPart)
                    {
                        localLeapTable.IsDownloaded = true;

                        // Check if it is a deleted table
                        var deleteCode = table.Element("DeleteCode")?.Value;

                        // Check if Delete Code is available and its not equal to "0"
                        if (!string.IsNullOrWhiteSpace(deleteCode) && deleteCode != "0")
                        {
                            localLeapTable.IsDeletedTable = true;
                        }
                    }
                }

                if (localLeapTable.TableType == "APITable")
                {
                    // Get Fields info
                    if (!string.IsNullOrWhiteSpace(table.Element("Fields")?.Value))
                    {
                        // A field is kept only when its FieldId is a GUID or numeric and its Name
                        // is non-blank.
                        List<XElement> validElements = table.Element("Fields")
                            ?.Elements("Field").Where(e => (e.Element("FieldId").Value.IsGUID() || e.Element("FieldId").Value.IsNumeric())
                                                            && !string.IsNullOrWhiteSpace(e.Element("Name")?.Value)).ToList();

                        Newtonsoft.Json.Linq.JArray jsonArray = new Newtonsoft.Json.Linq.JArray();
                        foreach (var element in validElements)
                        {
                            // SerializeXNode keeps the root element's name, so each entry is an
                            // object wrapped under a "Field" key.
                            var fieldJson = Newtonsoft.Json.Linq.JObject.Parse(Newtonsoft.Json.JsonConvert.SerializeXNode(element));
                            jsonArray.Add(fieldJson);
                        }

                        localLeapTable.Fields = jsonArray;
                    }
                }
            }
        }

        /// <summary>
        /// Splits on '.' and returns the part at index 1, for example "2.5.0" gives "5". A version
        /// with no dot gives an empty string.
        /// </summary>
        private string GetSecondPartFromVersion(string version)
        {
            string[] parts = version.Split('.');
            if (parts.Length > 1)
            {
                return parts[1];
            }
            else
            {
                return string.Empty;
            }
        }
    }

    public partial class ZendaLioervice
    {
        /// <summary>
        /// Loads the card list and the matter XML fresh, appends the parsed relations and returns
        /// the list. A caller that passes null still receives the newly created list.
        /// </summary>
        public async Task<List<ICardRelation>> GetCardRelations(List<ICardRelation> cardRelations, string matterId)
        {
            if (cardRelations == null)
            {
                cardRelations = new List<ICardRelation>();
            }
            XElement cardListXml = await _cardService.CreateCardList(matterId);
            XElement matterXml = XMLUtil.LoadXMLFile(_leapPathService.MatterXmlPath(matterId));
            cardRelations.AddRange(GetCardRelations(cardListXml, matterXml));
            return cardRelations;
        }
    }
}
