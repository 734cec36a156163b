/*
 * Wraps three calls to one integrator API whose base URL comes from DNS configuration: sharing
 * documents with recipients, fetching a firm's white-label settings and listing the file types
 * allowed for sharing. Each call builds a RestSharp client and request through extension helpers
 * and adds the token service's default headers. It deserializes the JSON body only when the
 * response is successful and otherwise returns null.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ElriZa.WriteBack;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class ObvoLioIntegratorApiService : IObvoLioIntegratorApiService
    {
        private readonly ILogger _logger;
        private readonly ITokenService _tokenService;
        private readonly string _baseUrl;

        public ObvoLioIntegratorApiService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<ObvoLioIntegratorApiService>();
            _baseUrl = dnsConfigService.ObvoLioIntegratorApi;
            _tokenService = tokenService;
        }

        /// <summary>
        /// Unlike the two getters, this method has no try/catch, so an exception such as a JSON
        /// deserialization error reaches the caller instead of becoming null.
        /// </summary>
        public async Task<ObvoLioShareV2Response> PostShareMessageV2Async(string matterId, List<string> documentIds, List<ObvoLioRecipient> shareRecipients, ObvoLioDocumentAccessType accessType, string convertOption, string accessToken)
        {
            // Every recipient gets the same access type, sent as the enum's numeric value in
            // string form; an access type whose value is 2 is sent as "2" for each recipient.
            var recipients = shareRecipients.Select(r => new ObvoLioRecipientRequest(firstName: r.FirstName, lastName: r.LastName, email: r.Email, accessType: ((int)accessType).ToString())).ToList();
            var client = _baseUrl.CreateClient();
            var requestBaseUrl = "/api/v2/share/viaoutlook";
            var body = JsonConvert.SerializeObject(new ObvoLioShareV2Request()
            {
                MatterId = matterId,
                DocumentIds = documentIds,
                Recipients = recipients,
                ConvertOption = convertOption
            });

            // The access token and the serialized body are both handed to CreateRequest; the body
            // holds the matter, document ids, recipients and convert option.
            var request = requestBaseUrl.CreateRequest(Method.Post, accessToken, body);
            ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService);
            request.AddHeader("User-Agent", "Northwind Office Automation");

            var restResponse = await client.ExecuteAsync(request);

            // A non-successful status yields null, so callers detect failure by checking for null.
            ObvoLioShareV2Response response = null;
            if (restResponse.IsSuccessful)
            {
                response = JsonConvert.DeserializeObject<ObvoLioShareV2Response>(restResponse.Content);
            }

            return response;
        }

        public async Task<ObvoLioWhiteLabel> GetWhiteLabelSettingsAsync(string firmId, string accessToken)
        {
            try
            {
                var client = _baseUrl.CreateClient();
                // The firm id becomes a path segment: firm "42" gives
                // /api/WhiteLabel/themes/firm/42/setting.
                var requestBaseUrl = "/api/WhiteLabel/themes/firm/" + firmId + "/setting";
                var request = requestBaseUrl.CreateRequest(Method.Get, accessToken, null);
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService);
                var restResponse = await client.ExecuteAsync(request);
                ObvoLioWhiteLabel response = null;
                if (restResponse.IsSuccessful)
                {
                    response = JsonConvert.DeserializeObject<ObvoLioWhiteLabel>(restResponse.Content);
                }

                return response;
            }
            catch (Exception ex)
            {
                // Any exception, including a JSON parse error, is logged by its message only and
                // turned into null, the same result as an unsuccessful response.
                _logger.Error(ex.Message);
                return null;
            }
        }

        public async Task<List<string>> GetValidFileTypesAsync(string accessToken)
        {
            try
            {
                var client = _baseUrl.CreateClient();
                var requestBaseUrl = "/api/v2/share/validTypes";
                var request = requestBaseUrl.CreateRequest(Method.Get, accessToken, null);
                request.AddHeader("User-Agent", "Northwind Office Automation");
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService);

                var restResponse = await client.ExecuteAsync(request);

                List<string> response = null;
                if (restResponse.IsSuccessful)
                {
                    // The body is expected to be a JSON array of strings.
                    response = JsonConvert.DeserializeObject<List<string>>(restResponse.Content);
                }

                return response;
            }
            catch (Exception ex)
            {
                // As in GetWhiteLabelSettingsAsync, failures are logged and reported as null, so a
                // null result doesn't mean an empty list.
                _logger.Error(ex.Message);
                return null;
            }
        }
    }
}
