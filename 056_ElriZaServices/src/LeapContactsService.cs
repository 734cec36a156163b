/*
 * Builds email contact lists, one for the firm's active staff and one for the cards linked to a
 * matter. Staff entries come from each staff member's record XML. Matter entries go through a
 * chain of steps: the matter's table aliases are loaded into `_aliases`, then each card record is
 * parsed and its table substituted and named by `GetMatterCard`. `ProcessCard` next turns each
 * card into person contacts plus any leftover card-level emails, duplicates are dropped, and the
 * result is flattened to one entry per address. Exceptions are logged and swallowed at most steps,
 * so callers get a possibly partial list rather than an error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Leap;
using ElriZa.Services.Interfaces;

namespace ElriZa.Services
{
    public class LeapContactsService : ILeapContactsService
    {
        private readonly ILeapPathService _leapPathService;
        private readonly IAutomationSettingsService _automationSettingsService;
        private readonly ITableAliasService _tableAliasService;
        private readonly ISqliteStaffInfoListService _sqliteStaffInfoListService;
        private readonly ICardService _cardService;
        private readonly ILogger _logger;
        /// <summary>
        /// Alias names keyed by table id, filled by `GetMatterEmailContacts` for the current matter
        /// and read by `GetTableName`.
        /// </summary>
        private Dictionary<string, string> _aliases;
        /// <summary>
        /// Carries both outputs of `CheckSubstitution`, since a card's table id can be replaced and
        /// its client flag set in the same check.
        /// </summary>
        private struct SubstitutionResult
        {
            public string TableId { get; set; }
            public bool IsClient { get; set; }
        }

        public LeapContactsService(ILeapPathService leapPathService, IAutomationSettingsService automationSettingsService, ITableAliasService tableAliasService, ISqliteStaffInfoListService sqliteStaffInfoListService, ICardService cardService)
        {
            _logger = LoggerFactory.Create<LeapContactsService>();
            _leapPathService = leapPathService;
            _automationSettingsService = automationSettingsService;
            _tableAliasService = tableAliasService;
            _sqliteStaffInfoListService = sqliteStaffInfoListService;
            _cardService = cardService;
        }

        public async Task<List<PelvaVikContact>> GetFirmEmailContacts()
        {
            var contacts = new List<PelvaVikContact>();
            try
            {
                var staffInfoList = await _sqliteStaffInfoListService.GetStaffInfoList();
                // Staff with `DeleteCode` set are excluded before any record file is read.
                var staff = staffInfoList.Where(x => x.DeleteCode == false).ToList();
                foreach(var s in staff)
                {
                    var xml = XMLUtil.LoadXMLFile(_leapPathService.StaffRecordXMLPath(s.StaffId));
                    if (xml != null)
                    {
                        // A staff member appears only if the record has a non-blank `Email`
                        // element, even when a LeapAuth email exists.
                        if (xml.Element("Email") != null && !string.IsNullOrWhiteSpace(xml.Element("Email").Value))
                        {
                            // The LeapAuth email under `Preferences`, when non-blank, wins over
                            // the plain `Email` value.
                            var leapauthemail = xml.Element("Preferences")?.Element("LeapAuth")?.Element("Email")?.Value;
                            var contact = new PelvaVikContact
                            {
                                Email = string.IsNullOrWhiteSpace(leapauthemail) ? xml.Element("Email").Value : leapauthemail,
                                Name = s.Name,
                                StaffId = s.StaffId
                            };
                            contacts.Add(contact);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return contacts;
        }

        public async Task<List<PelvaVikContact>> GetMatterEmailContacts(string matterId)
        {
            // This must run before `GetMatterContacts`, because `GetTableName` reads `_aliases`
            // while each card is built.
            _aliases = await _tableAliasService.GetApplicableAliases(matterId);
            var contacts = new List<PelvaVikContact>();
            try
            {
                var matterContacts = await GetMatterContacts(matterId);
                foreach (var mc in matterContacts)
                {
                    // One entry is produced per address, so a contact with two emails yields two
                    // entries and one with none yields nothing.
                    foreach (var email in mc.Addresses)
                    {
                        var contact = new PelvaVikContact
                        {
                            Email = email,
                            Name = mc.Description + " (" + mc.Role + ")",
                            TableId = mc.TableId,
                            DisplaySequence = mc.DisplaySequence
                        };
                        contacts.Add(contact);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return contacts;
        }

        private async Task<List<LeapContact>> GetMatterContacts(string matterId)
        {
            var contacts = new List<LeapContact>();
            var matterContacts = await _cardService.CreateCardListFromMatterCards(matterId);

            // Card records with a blank or missing `RecordId` are skipped before any card is
            // loaded.
            var cards = matterContacts.Elements("Card").Where(c => !string.IsNullOrWhiteSpace(c.Element("RecordId")?.Value));
            foreach (var card in cards)
            {
                var matterCard = await GetMatterCard(card, matterId);
                // A null card means parsing or lookup failed inside `GetMatterCard`, and that card
                // is skipped.
                if (matterCard != null && !string.IsNullOrWhiteSpace(matterCard.CardId))
                {
                    var ldcs = ProcessCard(matterCard);
                    if (ldcs != null && ldcs.Count > 0)
                    {
                        foreach (var ldc in ldcs)
                        {
                            // Contacts already present by `LeapContactComparer` are dropped, so
                            // the first occurrence keeps its table and order.
                            if (!contacts.Contains(ldc, new LeapContactComparer()))
                            {
                                contacts.Add(ldc);
                            }
                        }
                    }
                }
            }
            return contacts;
        }

        private async Task<MatterCard> GetMatterCard(XElement matterCardRecordXML, string matterId)
        {
            MatterCard matterCard = null;
            try
            {
                var isClient = false;
                // A missing element here throws; the catch below logs it and the method returns
                // null.
                string cardId = matterCardRecordXML.Element("RecordId").Value;
                string tableId = matterCardRecordXML.Element("Table_TableId").Value;
                string displaySequence = matterCardRecordXML.Element("DisplaySequence").Value;

                if (string.IsNullOrWhiteSpace(cardId) || string.IsNullOrWhiteSpace(tableId))
                {
                    return null; // Should not have blank record
                }

                // `long.Parse` throws on a blank or non-numeric `Order`, which also ends in a null
                // result.
                var tableOrder = long.Parse(matterCardRecordXML.Element("Order").Value);

                // `isClient` is still false at this point, and only a client-table substitution
                // sets it to true.
                var substitutionResult = await CheckSubstitution(matterId, tableId, isClient);
                tableId = substitutionResult.TableId;
                isClient = substitutionResult.IsClient;
                // The name is looked up after substitution, so it describes the replacement table.
                string tableName = GetTableName(tableId);

                matterCard = new MatterCard
                {
                    CardId = cardId,
                    TableOrder = tableOrder,
                    TableId = tableId,
                    TableName = tableName,
                    IsClient = isClient,
                    DisplaySequence = displaySequence
                };
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return matterCard;
        }

        private List<LeapContact> ProcessCard(MatterCard matterCard)
        {
            var leapContacts = new List<LeapContact>();
            try
            {
                var leapCard = new LeapCard(matterCard.CardId);
                if (leapCard != null)
                {
                    // Persons must be added first, because `AddCardEmailsIfRequired` skips
                    // addresses that persons already hold.
                    ProcessLeapCardPersons(leapCard, matterCard, leapContacts);
                    AddCardEmailsIfRequired(leapCard, matterCard, leapContacts);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                // Null rather than an empty list signals failure, and the caller ignores both the
                // same way.
                return null;
            }
            return leapContacts;
        }

        private void ProcessLeapCardPersons(LeapCard leapCard, MatterCard matterCard, List<LeapContact> leapContacts)
        {
            foreach (var p in leapCard.Persons)
            {
                var leapContact = CreateLeapContact(matterCard, p.Description, p.PersonId);
                leapContact.Addresses.AddRange(p.EmailAddresses);
                leapContacts.Add(leapContact);
            }
        }

        /// <summary>
        /// For example, if a person holds a@x and the card holds a@x and b@x, one extra contact is
        /// added carrying only b@x. The match uses exact, case-sensitive string equality.
        /// </summary>
        private void AddCardEmailsIfRequired(LeapCard leapCard, MatterCard matterCard, List<LeapContact> leapContacts)
        {
            var cardEmails = new List<string>();
            var existingEmails = leapContacts.SelectMany(lc => lc.Addresses).ToList();
            foreach (var e in leapCard.EmailAddresses)
            {
                if (!existingEmails.Contains(e))
                {
                    cardEmails.Add(e);
                }
            }

            if (cardEmails.Any())
            {
                // A card-level contact uses the card's description and the card id as its record
                // id.
                var leapContact = CreateLeapContact(matterCard, leapCard.Description, matterCard.CardId);
                leapContact.Addresses = cardEmails;
                leapContacts.Add(leapContact);
            }
        }

        private LeapContact CreateLeapContact(MatterCard matterCard, string description, string id)
        {
            return new LeapContact
            {
                Role = matterCard.TableName,
                Description = description,
                LEAPRole = matterCard.TableName,
                IsClient = matterCard.IsClient,
                Order = matterCard.TableOrder,
                TableId = matterCard.TableId,
                DisplaySequence = matterCard.DisplaySequence,
                RecordId = id
            };
        }

        private async Task<SubstitutionResult> CheckSubstitution(string matterId, string tableId, bool isClient)
        {
            var result = new SubstitutionResult { TableId = tableId, IsClient = isClient };

            try
            {
                // Substitutions just apply to contacts - client, other side etc
                if (Int32.TryParse(tableId, out int intTableId))
                {
                    if (intTableId != 3 && //Client
                        intTableId != 4 && //Other side solicitor
                        intTableId != 7 && // Other side
                        intTableId != 193) //Other side Insurer
                    {
                        return result;
                    }
                }
                else
                {
                    return result;
                }

                // The card list is loaded again here, so each substitution check reads the
                // matter's cards a second time.
                var cardList = await _cardService.CreateCardListFromMatterCards(matterId);
                var subElement = cardList.Element("Substitution");
                if (subElement != null)
                {
                    switch (intTableId)
                    {
                        // A client table is marked as client even when no usable substitution
                        // value exists.
                        case 3: // client
                            result.TableId = SubstituteTableID(tableId, subElement.Elements("Client")?.FirstOrDefault());
                            result.IsClient = true;
                            break;
                        case 7: // other side
                            // For example, table "7" with an `OtherSide` value of "512" becomes
                            // table "512".
                            result.TableId = SubstituteTableID(tableId, subElement.Elements("OtherSide")?.FirstOrDefault());
                            break;
                        case 4: // other side solicitor
                            result.TableId = SubstituteTableID(tableId, subElement.Elements("OtherSideSolicitor")?.FirstOrDefault());
                            break;
                        case 193: // other side insurer
                            result.TableId = SubstituteTableID(tableId, subElement.Elements("OtherSideInsurer")?.FirstOrDefault());
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return result;
        }

        /// <summary>
        /// Returns the original id when the element is null, its value is not an integer, or the
        /// value is "0". Otherwise the element's value becomes the new table id.
        /// </summary>
        private string SubstituteTableID(string tableId, XElement oMatterElement)
        {
            var newTableId = tableId;

            try
            {
                if (oMatterElement == null)
                    return newTableId;
                if (Int32.TryParse(oMatterElement.Value, out int intMatter))
                {
                    if (oMatterElement.Value == "0")
                        return newTableId; // Client, other side etc may not be set and if 0 use the appropriate table
                    newTableId = oMatterElement.Value; // Must be matter element if not 0
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return newTableId;
        }

        private string GetTableName(string tableId)
        {
            string tableName = string.Empty;

            // A matter alias takes precedence over the table's own name.
            if (_aliases.ContainsKey(tableId))
            {
                tableName = _aliases[tableId];
            }
            else
            {
                // The table XML path depends on whether content development is enabled in the
                // automation settings.
                var tablePath = _leapPathService.TableXmlPath(tableId, _automationSettingsService.ContentDevelopmentEnabled);
                try
                {
                    XElement xml = XMLUtil.LoadXMLFile(tablePath);
                    tableName = xml.Element("Name").Value;
                }
                catch (Exception ex)
                {
                    // A load failure or a missing `Name` element leaves the table name as an empty
                    // string.
                    _logger.Error(ex);
                }
            }

            return tableName;
        }
    }
}
