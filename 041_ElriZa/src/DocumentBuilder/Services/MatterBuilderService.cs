/*
 * Creates a new matter by loading its matter type, building a matter object from the caller's
 * options with defaults filled in, and posting it to the configured API's "matter" endpoint.
 * InitialisingMatter drives the flow: it awaits the matter type, passes it with the staff id,
 * options and card to InitMatterJson, and then sends the card as initParameters beside the built
 * object as matter. InitMatterJson returns both a matter model and one init parameter for the
 * client card, whose display order comes from ToDisplayOrder.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.WriteBack;
using ElriZa.WriteBack.Services.Contracts;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using Microsoft.Extensions.Options;
using ElriZa.Core.Config;
using ElriZa.Core.Models;
using ElriZa.WriteBack.DTOs;

namespace DocumentBuilder.Services
{
    public class MatterBuilderService: IMatterBuilderService
    {
        /// <summary>
        /// Table id used both to find the client card among the matter type's cards and as the
        /// table id and name of the init parameter built for it.
        /// </summary>
        private static readonly string ClientTableId = "3";

        private IOptions<ApiSettings> _apiSettings;

        private readonly IMatterTypeService _matterTypeService;

        /// <summary>
        /// Weight given to a card's order in ToDisplayOrder, so each order step outweighs up to 999
        /// index steps of SameTypeRange.
        /// </summary>
        private static readonly int DifferentTypeRange = 1000000;

        private static readonly int SameTypeRange = 1000;

        public MatterBuilderService(IOptions<ApiSettings> apiSettings, IMatterTypeService matterTypeService)
        {
            _apiSettings = apiSettings;
            _matterTypeService = matterTypeService;
        }

        /// <summary>
        /// Returns the response body when the POST succeeds and an empty string when it does not,
        /// so callers must check for empty. Exceptions from the matter type lookup or the request
        /// are rethrown unchanged.
        /// </summary>
        public async Task<string> InitialisingMatter(IUserInfo userInfo, string sessionId, JObject card, JObject options, string matterTypeId)
        {
            try 
            { 
                // Get MatterType Info for building the Matter Json
                var matterType = await _matterTypeService.GetMatterType(userInfo.AccessToken, matterTypeId);
                // Setup Init Matter Object
                var initMatter = InitMatterJson(userInfo.StaffId.ToString(), options, matterType, card);

                var client = RestSharpExtensions.CreateClient(_apiSettings.Value.SiriusApi);
                // The body's matter field holds InitMatterJson's whole result, which itself
                // contains a matter and an initParameters entry, while the top-level
                // initParameters is the raw card.
                var request = RestSharpExtensions.CreateRequest("matter", Method.Post, userInfo.AccessToken, JsonConvert.SerializeObject(new { initParameters = card, matter = initMatter })); 
                var response = await client.ExecuteAsync(request);

                return response.IsSuccessful ? response.Content : string.Empty;
            }
            catch(Exception)
            {
                throw;
            }
        }

        private object InitMatterJson(string staffId, JObject optionsObj, MatterTypeDTO matterType, JObject cardObj)
        { 
            // Round-tripping through a string gives dynamic objects, so missing properties such as
            // options.id read as null instead of throwing.
            dynamic card = JsonConvert.DeserializeObject<dynamic>(cardObj.ToString());
            dynamic options = JsonConvert.DeserializeObject<dynamic>(optionsObj.ToString());

            // A null or empty id gets a fresh GUID, so every matter sent carries an id.
            var matterId = IsEmptyString((string)options.id) ? System.Guid.NewGuid().ToString() : options.id;
            // One new GUID serves as both cardId and cardName of the client init parameter.
            var cardId = System.Guid.NewGuid().ToString();
            // The matter type must contain a card with ClientTableId. Otherwise Find returns null,
            // and reading clientCard.Order below throws.
            var clientCard = matterType.Cards.Find(c => c.TableId == ClientTableId);

            // Blank people fields fall back to the current staff id, and a blank file number
            // becomes "-1". The default acl entries use ??, so only a null option falls back to
            // staffId, and an empty string is kept.
            var initMatterModel = new 
            {
                id = matterId,
                precedentType = "Matter",
                matterTypeName = matterType.Name,
                matterTypeId = matterType.Id,
                fileNumber = IsEmptyString((string)options.fileNumber) ? "-1" : options.fileNumber,
                creditForFile = IsEmptyString((string)options.credit) ? staffId : options.credit,
                personResponsible = IsEmptyString((string)options.personResponsible) ? staffId : options.personResponsible,
                personActing = IsEmptyString((string)options.personActing) ? staffId : options.personActing,
                personAssisting = IsEmptyString((string)options.personAssisting) ? staffId : options.personAssisting,
                workObtained = options.workObtained,
                referrerCardId = options.referrerCardId,
                referrerPersonId = options.referrerPersonId,
                acl = options.acl != null ? options.acl : new
                {
                    restricted = false,
                    entries = new object[]
                    {
                        new { id = options.credit ?? staffId, permission = 1 },
                        new { id = options.personResponsible ?? staffId, permission = 2 },
                        new { id = options.personActing ?? staffId, permission = 3 },
                        new { id = options.personAssisting ?? staffId, permission = 4 }
                    }
                },
                accounting = options.accounting ?? new
                {
                    invoicesDefaultInterestRate = 0,
                    fixedAmountInvoicesDueBy = 0,
                    profitPercent = 0,
                    rateAdjustment = 0,
                    interestOnInvoices = false,
                    billingMethod = JObject.Parse("{'fixed' : false, 'fixedAmount': 0}"),
                    derivedRate = new { higher = false, rateType = (string)null },
                    payAllAccountingRolesEqually = false,
                    feeScheduleId = (string)null
                },
                involvements = new 
                {
                    client = options.clientId == null ? null : options.clientId,
                    otherSide = options.otherSideId == null ? null : options.otherSideId,
                    otherSideSolicitor = options.otherSideSolicitorId == null ? null : options.otherSideSolicitorId,
                    otherSideInsurer = options.otherSideInsurerId == null ? null : options.otherSideInsurerId
                },
                category = options.category == null ? "Dummy" : options.category,
                niceName = 0,
                client = matterType.Title.Client,
                clientPrefix = matterType.Title.ClientPrefix,
                clientSuffix = matterType.Title.ClientSuffix,
                clientSuffixExpressed = true,
                other = matterType.Title.Other,
                otherPrefix = matterType.Title.OtherPrefix,
                otherSuffix = matterType.Title.OtherSuffix,
                otherSuffixExpressed = true,
                custom = "True",
                useCustom = "True",
                status = options.state == null ? null : options.state,
                custom2 = options.description == null ? null : options.description,
                descriptionAsPrefix = options.description == null ? null : options.description,
                useAutoCustomDescription = options.autoCustomDescription ?? true
            };

            return new 
            {
                matter = initMatterModel,
                initParameters = new object []
                {
                    new {
                        // The card's __id and reference become the init parameter's id and value,
                        // and index 1 fixes it as the first card of its type.
                        id = card.__id,
                        tableId = ClientTableId,
                        tableName = ClientTableId,
                        value = card.reference,
                        index = 1,
                        order = ToDisplayOrder(clientCard.Order, 1),
                        precedents = new JArray(),
                        cardId = cardId,
                        cardName = cardId
                    }
                }
            };
        }

        /// <summary>
        /// Combines a card type's order with its position inside that type, so ordering is by type
        /// first and then by index. For example, order 3 and index 1 give 3,000,000 + 1,000 =
        /// 3,001,000. An order of 2148 or more exceeds the int range.
        /// </summary>
        private int ToDisplayOrder(int order, int index)
        {
            return (DifferentTypeRange * order) + (SameTypeRange * index);
        }

        /// <summary>
        /// Only null and "" count as empty, so a whitespace-only option is kept as given.
        /// </summary>
        private bool IsEmptyString(string str)
        {
            return (str == null || str == "");
        }
    }
}
