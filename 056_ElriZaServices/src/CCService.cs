/*
 * Builds the CC text for a list of cards. For each card it asks a calc service, chosen per
 * document, to evaluate the card's title and postal address, and it joins the results into one
 * multi-line string. GetCCValues walks the cards in order and awaits GetCCValue for each card
 * before starting the next. It passes along the token and session context taken from the document
 * info.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using ElriZa.Services.Logging;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Services
{
    public class CCService : ICCService
    {
        /// <summary>
        /// The factory that GetCCValue asks for a calc service, once for every card.
        /// </summary>
        private readonly LocalCalcServiceFactory _localCalcServiceFactory;
        private readonly ILogger _logger;

        public CCService(LocalCalcServiceFactory localCalcServiceFactory)
        {
            _logger = LoggerFactory.Create<CCService>();
            _localCalcServiceFactory = localCalcServiceFactory;
        }

        public async Task<string> GetCCValues(List<CardInfo> personInfos, ITalveRexumentInfo documentInfo)
        {
            IContext sessionContext = documentInfo.GetSessionContext();
            string token = documentInfo.Token;
            string firmGUID = documentInfo.FirmId;

            StringBuilder sb = new StringBuilder();

            // Counts the cards already written, so a blank line goes only between cards and never
            // before the first one.
            int addedPerson = 0;
            foreach (var person in personInfos)
            {
                if (addedPerson > 0)
                {
                    //add blank line in between persons after the first
                    sb.AppendLine("");
                }

                sb.Append(await GetCCValue(person.CardId, firmGUID, sessionContext, token, documentInfo.UseRenraRiaServices));
                addedPerson++;
            }

            return sb.ToString();
        }

        private async Task<string> GetCCValue (string cardGUID, string firmGUID, IContext sessionContext, string token, bool useRenraRiaServices)
        {
            StringBuilder fieldText = new StringBuilder();
            try 
            {
                string cardTitlePath = "title";
                string cardPostalAddressPath = "postalAddress";

                char[] delim = new char[] { '\r', '\n' };

                string[] paths = { cardTitlePath, cardPostalAddressPath };
                // When the document info's flag is true, the RenraRia calc service is used;
                // otherwise the LeapOnline one is used.
                var calcService = _localCalcServiceFactory.Resolve(useRenraRiaServices ? CommunicationServiceType.RenraRiaCalcService : CommunicationServiceType.LeapOnlineCalcService);

                var cardData = new JObject();
                // Both paths are evaluated in one call against the card id, with an empty JObject
                // passed as the card data.
                var result = await calcService.EvaluatePaths(token, paths, sessionContext, cardData, cardGUID);
                if (result != null)
                {
                    // Each value is the Result of the first entry whose Path matches the requested
                    // path.
                    string title = result.Where(n => n.Path == cardTitlePath).Select(n => n.Result).FirstOrDefault().ToString();
                    string postalAddress = result.Where(n => n.Path == cardPostalAddressPath).Select(n => n.Result).FirstOrDefault().ToString();

                    if (!string.IsNullOrEmpty(title))
                    {
                        // The text is split on either '\r' or '\n', so "Mr A\r\nSmith" gives "Mr
                        // A", "" and "Smith", and each piece is appended as its own line.
                        var titleLines = title.Split(delim);
                        foreach (var titleLine in titleLines)
                        {
                            fieldText.AppendLine(titleLine);
                        }
                    }
                    if (!string.IsNullOrEmpty(postalAddress))
                    {
                        var postalAddressLines = postalAddress.Split(delim);
                        foreach (var postalAddressLine in postalAddressLines)
                        {
                            fieldText.AppendLine(postalAddressLine);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // A failure anywhere in the lookup or evaluation is logged and not thrown. The
                // method then returns whatever lines were built before the failure, possibly none,
                // so that card adds empty text.
                _logger.Error(e);
            }

            return fieldText.ToString();
        }
    }
}
