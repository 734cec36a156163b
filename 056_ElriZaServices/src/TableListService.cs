/*
 * Builds the list of tables for a matter as Table XML elements, each wrapped in a TableInfo.
 * GetTables starts from a fixed default entry and joins the matter's card list with the stored
 * table list, adding one entry for each matched card. AddGenericTableType then appends a fixed set
 * of table ids that are still missing, and the alias service renames the tables last. Any
 * exception is logged, and whatever list was built up to that point is returned.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public class TableListService : ITableListService
    {
        private readonly ITableAliasService _tableAliasService;
        private readonly ISqliteTableListService _sqliteTableListService;
        private readonly ICardService _cardService;
        private readonly ILogger _logger;

        public TableListService(ITableAliasService tableAliasService, ISqliteTableListService sqliteTableListService, ICardService cardService)
        {
            _logger = LoggerFactory.Create<TableListService>();
            _tableAliasService = tableAliasService;
            _sqliteTableListService = sqliteTableListService;
            _cardService = cardService;
        }

        public async Task<List<TableInfo>> GetTables(string matterId)
        {
            var tableInfoList = new List<TableInfo>();

            try
            {
                // The "(Default)" entry with ID -3 is present even when the card list or the table
                // list is null or empty.
                var tablesXMLSTring = "<Tables><Table ID=\"-3\" Name=\"(Default)\" DisplaySequence=\"-3\"></Table></Tables>";
                var tableXML = XElement.Parse(tablesXMLSTring);

                var cardListXML = await _cardService.CreateCardList(matterId);
                var tablesDTOs = await _sqliteTableListService.GetTableList();

                if (tablesDTOs != null && tablesDTOs.Any() && cardListXML != null)
                {
                    // Matches each card element's Table_TableId child against TableId. A card
                    // without that child throws here, and the method then returns an empty list.
                    // Distinct compares the anonymous objects by all four values, so two cards
                    // with the same table and DisplaySequence give one entry.
                    var tablesInCard = cardListXML.Elements().Join(tablesDTOs,
                        c => c.Element("Table_TableId").Value,
                        t => t.TableId,
                        (c, t) => new
                        {
                            Id = c.Element("Table_TableId").Value,
                            Name = t.Name,
                            DisplaySequence = c.Element("DisplaySequence")?.Value,
                            DocName = t.DocName
                        })
                        .Distinct()
                        .ToList();

                    foreach (var tableDb in tablesInCard)
                    {
                        // An empty sequence counts as 1, and only values above 1 are added to the
                        // name. A table "Client" with sequence "2" becomes "Client 2", while "1"
                        // stays "Client". A non-numeric value throws in int.Parse.
                        var displaySequence = string.IsNullOrEmpty(tableDb.DisplaySequence) ? "1" : tableDb.DisplaySequence;
                        var seqText = int.Parse(displaySequence) > 1 ? " " + displaySequence : "";
                        var tableName = tableDb.Name + seqText;
                        // The name and DocName are escaped; Id goes into the attribute text as
                        // it is, so a quote or ampersand in it breaks the parse.
                        var tableString = $"<Table ID=\"{tableDb.Id}\" Name=\"{SecurityElement.Escape(tableName)}\" DocTableName=\"{SecurityElement.Escape(tableDb.DocName)}\" DisplaySequence=\"{displaySequence}\"></Table>";
                        tableXML.Add(XElement.Parse(tableString));
                    }
                    AddGenericTableType(tableXML, tablesDTOs);
                }

                // Every element, the default included, carries a Name attribute, which becomes
                // TableName before aliases are applied.
                foreach (var doc in tableXML.Elements())
                {
                    tableInfoList.Add(new TableInfo
                    {
                        TableName = doc.Attribute("Name").Value,
                        TableXML = doc
                    });
                }

                //Replace the Table Names With Aliases
                tableInfoList = (await _tableAliasService.ReplaceTableNamesWithAliases(tableInfoList, matterId)).ToList();

            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return tableInfoList;
        }

        /// <summary>
        /// Appends each listed id only when no element has that ID yet and the stored table list
        /// contains it, always with DisplaySequence 1. Tables the matter already has cards for keep
        /// their joined entries.
        /// </summary>
        private void AddGenericTableType(XElement tablesXML, List<TableListDTO> tables)
        {
            var tablesToAdd = new string[] { "3", "4", "7", "193" };
            for (int i = 0; i < tablesToAdd.Length; i++)
            {
                string idToAdd = tablesToAdd[i];
                // Add solicitor values if missing from table list 
                var tableInXml = tablesXML.Elements().FirstOrDefault(t => t.Attribute("ID").Value == idToAdd);
                if (tableInXml == null)
                {
                    var tableInDatabase = tables.FirstOrDefault(t => t.TableId == idToAdd);
                    if (tableInDatabase != null)
                    {
                        var tableString = $"<Table ID=\"{tableInDatabase.TableId}\" Name=\"{SecurityElement.Escape(tableInDatabase.Name)}\" DocTableName=\"{SecurityElement.Escape(tableInDatabase.DocName)}\"  DisplaySequence=\"1\"></Table>";
                        tablesXML.Add(XElement.Parse(tableString));
                    }
                }
            }
        }
    }
}
