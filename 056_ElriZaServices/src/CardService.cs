/*
 * Builds the list of cards attached to a matter and groups them, with their people, by table.
 * Cards from local SQLite storage are merged with the matter cards and empty card roles returned
 * by the docs API. The result is converted to XML and then extended by the matter's substitution
 * rules. GetPersonCardList joins that XML with the table list and fills each table from the people
 * linked to each card, or else from the card's record file. Finally it swaps table names for
 * aliases, and most failures are logged, leaving partial or empty results.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using System.IO;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class CardService : ICardService
    {
        private readonly ILeapPathService _leapPathService;
        private readonly ITableAliasService _tableAliasService;
        private readonly ISqliteTableListService _sqliteTableListService;
        private readonly ISqlitePersonListService _sqlitePersonListService;
        private readonly ISqliteCardListService _sqliteCardListService;
        private readonly IXMLHelperService _xmlHelperService;
        private readonly IDocsApiService _docsApiService;
        private readonly ITokenService _tokenService;
        private readonly ILogger _logger;


        public CardService(ILeapPathService leapPathService, ITableAliasService tableAliasService,
            ISqliteTableListService sqliteTableListService, ISqlitePersonListService sqlitePersonListService, 
            ISqliteCardListService sqliteCardListService, IXMLHelperService xmlHelperService, 
            IDocsApiService docsApiService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<CardService>();
            _leapPathService = leapPathService;
            _tableAliasService = tableAliasService;
            _sqliteTableListService = sqliteTableListService;
            _sqlitePersonListService = sqlitePersonListService;
            _sqliteCardListService = sqliteCardListService;
            _xmlHelperService = xmlHelperService;
            _docsApiService = docsApiService;
            _tokenService = tokenService;
        }

        /// <summary>
        /// If anything fails before the alias step, an empty list is returned; if alias replacement
        /// itself fails, the list is returned without aliases.
        /// </summary>
        public async Task<List<TableCardInfo>> GetPersonCardList(string matterId)
        {
            var cardInfoList = new List<TableCardInfo>();
            try
            {
                var cardListXML = await CreateCardList(matterId);

                var tableList = await _sqliteTableListService.GetTableList();

                if (cardListXML != null && tableList != null && tableList.Any())
                {
                    // Cards are joined to tables on Table_TableId. Cards with a blank RecordId are
                    // dropped, such as the empty card roles, whose RecordId is set to an empty
                    // string.
                    var cardInfo = cardListXML.Elements().Join(tableList, c => c.Element("Table_TableId").Value, t => t.TableId,
                        (c, t) => new { c, t })
                        .Where(a => !string.IsNullOrWhiteSpace(a.c.Element("RecordId").Value))
                        .Select(a => new TableCardInfo()
                        {
                            Name = a.t.Name,
                            Table_TableId = a.c.Element("Table_TableId").Value
                        })
                        .Distinct().ToList();

                    if (cardInfo != null)
                    {
                        foreach (var cardResult in cardInfo)
                        {
                            // This filters the full XML by table id only, so cards of this table
                            // with an empty RecordId are included here as well.
                            var cards = cardListXML.Elements().Where(c => c.Element("Table_TableId").Value == cardResult.Table_TableId).ToList();
                            foreach (var card in cards)
                            {
                                var personInfoList = await GetPersonInfoList(
                                    card.Element("RecordId").Value,
                                    card.Element("DisplaySequence").Value);
                                // People linked to the card take precedence; the card's own record
                                // description is used as a single entry only when no person
                                // resolves.
                                if (personInfoList != null && personInfoList.Count > 0)
                                {
                                    cardResult.CardInfoList.AddRange(personInfoList);
                                }
                                else
                                {
                                    var info = GetCardInfo(card.Element("RecordId").Value, card.Element("DisplaySequence").Value);
                                    if (info != null)
                                    {
                                        cardResult.CardInfoList.Add(info);
                                    }
                                }
                            }
                            cardInfoList.Add(cardResult);
                        }
                    }
                }
                // Alias replacement runs even when no cards were found, on an empty list.
                cardInfoList = (await _tableAliasService.ReplaceTableNamesWithAliases(cardInfoList, matterId)).ToList();
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return cardInfoList;
        }

        /// <summary>
        /// Returns null when the card record file is missing or fails to load. A record without a
        /// Description element throws here, and the exception reaches GetPersonCardList's catch.
        /// </summary>
        private CardInfo GetCardInfo(string cardId, string displaySequence)
        {
            CardInfo cardInfo = null;
            var cardRecordPath = _leapPathService.CardRecordXMLPath(cardId);
            if (File.Exists(cardRecordPath))
            {
                var cardRecordXML = XMLUtil.LoadXMLFile(cardRecordPath);
                if (cardRecordXML != null)
                {
                    cardInfo = new CardInfo()
                    {
                        CardId = cardId,
                        DisplaySequence = displaySequence,
                        Name = cardRecordXML.Element("Description").Value
                    };
                }

            }
            return cardInfo;
        }

        /// <summary>
        /// Every entry shares the card's display sequence. If an error occurs, it is logged and the
        /// people collected before the failure are returned.
        /// </summary>
        private async Task<List<CardInfo>> GetPersonInfoList(string cardId, string displaySequence)
        {
            var personInfoList = new List<CardInfo>();
            try
            {
                var personList = await _sqlitePersonListService.GetPersonListForCard(cardId);
                if (personList != null && personList.Any())
                {
                    foreach (var person in personList)
                    {
                        var personInfo = GetPersonInfo(person.PersonId, displaySequence);
                        if (personInfo != null)
                        {
                            personInfoList.Add(personInfo);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return personInfoList.Distinct().ToList();
        }

        /// <summary>
        /// Returns null when the person's record file does not exist or cannot be loaded.
        /// </summary>
        private CardInfo GetPersonInfo(string personId, string displaySequence)
        {
            CardInfo personInfo = null;
            try
            {
                var personRecord = new LeapPerson(personId);
                if (personRecord.PersonXML != null)
                {
                    personInfo = new CardInfo()
                    {
                        CardId = personId,
                        Name = personRecord.Description,
                        DisplaySequence = displaySequence
                    };
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return personInfo;
        }

        /// <summary>
        /// Substitution has to follow building the card list, because it copies and retags cards
        /// already in it. If the matter XML fails to load, the list is returned without
        /// substitutions.
        /// </summary>
        public async Task<XElement> CreateCardList(string matterId)
        {
            XElement cardListXML = null;
            try
            {
                var matterPath = _leapPathService.MatterXmlPath(matterId);

                cardListXML = await CreateCardListFromMatterCards(matterId);
                var matterXML = XMLUtil.LoadXMLFile(matterPath);

                if (cardListXML != null && matterXML != null)
                {
                    // Each call maps a matter Substitution element to the table id whose cards it
                    // replaces, for example Client to table "3". The calls run in order, so a card
                    // retagged by one call is matched by a later call whose base value equals its
                    // new id.
                    CreateSubstitute(cardListXML, matterXML, "Client", "3");
                    CreateSubstitute(cardListXML, matterXML, "OtherSide", "7");
                    CreateSubstitute(cardListXML, matterXML, "OtherSideSolicitor", "4");
                    CreateSubstitute(cardListXML, matterXML, "OtherSideInsurer", "193");
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return cardListXML;
        }

        public async Task<List<MatterCardListDTO>> GetMatterCardListInfo(string matterId)
        {
            // The matter file's UTC write time is formatted once here with the current culture,
            // and the same string is passed to both lookups.
            var matterTimestampString = File.GetLastWriteTimeUtc(_leapPathService.MatterXmlPath(matterId)).ToString();
            var matterCards = await _sqliteCardListService.GetMatterCardListForMatter(matterId, matterTimestampString).ConfigureAwait(false);

            // A null result is tolerated: local cards keep their stored values and no empty roles
            // are appended.
            var matterCardsAndTables = await _docsApiService.GetMatterCardsAndDefinableTables(_tokenService.CurrentToken.AuthToken, matterId, matterTimestampString).ConfigureAwait(false);

            foreach (var matterCard in matterCards)
            {
                // A local card matches an API card when the table ids are equal and the API card's
                // Inherited value equals its RecordId. Only the first match is used, and cards
                // with no match are left unchanged.
                var actualMatterCard = matterCardsAndTables?.MatterCards?.FirstOrDefault(x => x.TableId == matterCard.Table_TableId && x.Inherited == matterCard.RecordId);
                if (actualMatterCard is not null)
                {
                    matterCard.MatterCardId = actualMatterCard.MatterCardId;
                    matterCard.DisplaySequence = actualMatterCard.FileOrder.ToString();
                    matterCard.Description = actualMatterCard.Description == null ? string.Empty : actualMatterCard.Description.ToString();
                    matterCard.Order = actualMatterCard.DisplayOrder.ToString();
                }
            }
            if (matterCardsAndTables is not null)
            {
                // Each empty card role becomes a placeholder card with no record, display sequence
                // "1" and the role's order. GetPersonCardList later skips these because their
                // RecordId is empty.
                matterCards.AddRange(matterCardsAndTables.EmptyCardRoles.Select(emptyCard => new MatterCardListDTO()
                {
                    MatterId = matterId,
                    RecordId = string.Empty,
                    Table_TableId = emptyCard.TableId,
                    DisplaySequence = "1",
                    MatterCardId = string.Empty,
                    Description = string.Empty,
                    Order = emptyCard.Order.ToString(),
                }));
            }

            return matterCards;
        }

        public async Task<XElement> CreateCardListFromMatterCards(string matterId)
        {
            var result = await GetMatterCardListInfo(matterId);
            // Later code reads the Table_TableId, RecordId and DisplaySequence children of each
            // Card element, so this conversion must keep producing them.
            var finalData = _xmlHelperService.ConvertListToXElement(result, "Cards", "Card");
            return finalData;
        }

        /// <summary>
        /// For each card of table baseValue, a copy keeping the original table id is appended, and
        /// the original is retagged to the substitute id, so the card appears under both tables.
        /// For example, Client substitution "12" turns one table-3 card into a table-12 card plus
        /// an appended table-3 copy. A missing, blank or "0" substitution value does nothing.
        /// </summary>
        private void CreateSubstitute(XElement cardListXML, XElement matterXML, string elementName, string baseValue)
        {
            var subValue = matterXML.Element("Substitution").Element(elementName)?.Value;
            if (subValue != null && !string.IsNullOrWhiteSpace(subValue) && subValue != "0")
            {
                // ToList takes a snapshot of the matches first, because cards are added to
                // cardListXML inside the loop.
                var baseCards = cardListXML.Elements().Where(x => x.Element("Table_TableId").Value == baseValue).ToList();
                foreach (var card in baseCards)
                {
                    // Since every card here already has baseValue, this check fails only when the
                    // substitute id equals baseValue, which keeps a card from being duplicated
                    // onto its own table.
                    if (card.Element("Table_TableId").Value != subValue)
                    {
                        cardListXML.Add(new XElement(card));
                        card.Element("Table_TableId").Value = subValue;
                    }
                }
            }
        }
    }
}
