/*
 * Reads and writes a firm's precedent usage records through a GraphQL endpoint over HTTP POST. The
 * small classes at the top are Json.NET shapes: GraphQLQuery is the request body, and the response
 * classes mirror the nested data object each operation returns. Each service method follows the
 * same steps. It forces TLS 1.2, creates a POST to the PrecedentUsageApi address and adds default
 * headers through ApiRequestHelper. It then writes the serialized query and reads and deserializes
 * the UTF-8 response. Any exception is logged and the method returns null, so null can mean a
 * failed call as well as an absent result.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    /// <summary>
    /// This is the body of every call, and the JsonProperty names produce the query and variables
    /// keys of a GraphQL request.
    /// </summary>
    public class GraphQLQuery
    {
        [JsonProperty("query")]
        public string Query { get; set; }
        [JsonProperty("variables")]
        public Dictionary<string, object> Variables { get; set; }
    }

    /// <summary>
    /// Each response wrapper mirrors the JSON nesting data → operation name → result, which is the
    /// path Json.NET fills.
    /// </summary>
    public class GetPrecedentsResponse
    {
        [JsonProperty("data")]
        public GetPrecedentData Data { get; set; }
    }

    public class GetPrecedentData
    {
        [JsonProperty("getPrecedent")]
        public PrecedentUsage GetPrecedent { get; set; }
    }

    public class ListFirmsPrecedentsResponse
    {
        [JsonProperty("data")]
        public ListFirmsPrecedentData Data { get; set; }
    }

    public class CreatePrecedentUsageResponse
    {
        [JsonProperty("data")]
        public CreatePrecedentUsageData Data { get; set; }
    }

    public class CreatePrecedentUsageData
    {
        [JsonProperty("createPrecedent")]
        public PrecedentUsage CreatePrecedent { get; set; }
    }

    public class ListFirmsPrecedentData
    {
        [JsonProperty("listFirmsPrecedents")]
        public ListFirmsPrecedentItems ListFirmsPrecedents { get; set; }
    }

    public class ListFirmsPrecedentItems
    {
        [JsonProperty("items")]
        public List<PrecedentUsage> Items { get; set; }
    }

    /// <summary>
    /// One usage record. The getPrecedent and createPrecedent selections do not request
    /// precedentId, so those methods fill it from their own arguments; listFirmsPrecedents does
    /// select it.
    /// </summary>
    public class PrecedentUsage
    {
        [JsonProperty("precedentId")]
        public string PrecedentId { get; set; }
        [JsonProperty("lastChoice")]
        public int LastChoice { get; set; }
        [JsonProperty("lastUsedVersion")]
        public string LastUsedVersion { get; set; }
        [JsonProperty("versionWhenChoiceMade")]
        public string VersionWhenChoiceMade { get; set; }
        /// <summary>
        /// Json.NET parses the date text into DateTime, and a missing value leaves the DateTime
        /// default.
        /// </summary>
        [JsonProperty("lastUpdateDate")]
        public DateTime LastUpdateDate { get; set; }
    }

    /// <summary>
    /// Serialized as the createprecedentinput variable, so its JSON names are the field names sent
    /// for the CreatePrecedentInput type declared in the mutation.
    /// </summary>
    public class CreatePrecedentUsageInput
    {
        [JsonProperty("firmId")]
        public string FirmId { get; set; }
        [JsonProperty("precedentId")]
        public string PrecedentId { get; set; }
        [JsonProperty("versionWhenChoiceMade")]
        public string VersionWhenChoiceMade { get; set; }
        [JsonProperty("lastUsedVersion")]
        public string LastUsedVersion { get; set; }
        [JsonProperty("lastChoice")]
        public int LastChoice { get; set; }
        [JsonProperty("lastUpdateDate")]
        public DateTime LastUpdateDate { get; set; }
        [JsonProperty("userId")]
        public string UserId { get; set; }
    }

    public class PrecedentUsageApiService : IPrecedentUsageApiService
    {
        private readonly ILogger _logger;
        /// <summary>
        /// Supplies the endpoint address, PrecedentUsageApi, for all three calls.
        /// </summary>
        private readonly IDnsConfigService _dnsConfigService;
        /// <summary>
        /// Passed to ApiRequestHelper together with the access token when headers are added.
        /// </summary>
        private readonly ITokenService _tokenService;

        public PrecedentUsageApiService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<PrecedentUsageApiService>();
            _dnsConfigService = dnsConfigService;
            _tokenService = tokenService;
        }

        /// <summary>
        /// Returns the firm's usage items as the server lists them, or null if the call or parsing
        /// fails.
        /// </summary>
        public async Task<List<PrecedentUsage>> ListFirmPrecedentsUsage(string accessToken, string firmId)
        {
            try
            {
                // ServicePointManager settings are process-wide, so this sets TLS 1.2 for later
                // ServicePoint-based requests in the whole process, not only this one.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                WebRequest req = WebRequest.Create(_dnsConfigService.PrecedentUsageApi);
                req.Method = "POST";
                req.ContentType = "application/json";

                ApiRequestHelper.ApplyDefaultRequestHeaders(req, accessToken, _tokenService);

                var gQuery = new GraphQLQuery
                {
                    Query = "query listFirmsPrecedents($firmId: String!, $limit: Int){listFirmsPrecedents(firmId: $firmId, limit: $limit){items {firmId precedentId lastChoice lastUsedVersion lastUpdateDate versionWhenChoiceMade userId}}}",
                    Variables = new Dictionary<string, object>
                    {
                        { "firmId", firmId }
                    }
                };

                // Closing the writer flushes its buffer into the request stream and closes it, and
                // the body must be complete before GetResponseAsync sends the request.
                StreamWriter stream = new StreamWriter(req.GetRequestStream());
                stream.Write(JsonConvert.SerializeObject(gQuery));
                stream.Close();

                using (var res = await req.GetResponseAsync()
                    .ConfigureAwait(false))
                {
                    using (var responseStream = res.GetResponseStream())
                    {
                        string result = new StreamReader(responseStream, Encoding.UTF8).ReadToEnd();
                        var response = JsonConvert.DeserializeObject<ListFirmsPrecedentsResponse>(result);

                        // If data or listFirmsPrecedents is missing from the response, this line
                        // throws, and the catch turns that into null after logging.
                        return response.Data.ListFirmsPrecedents.Items;
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
            return null;
        }

        /// <summary>
        /// Returns the firm's usage record for one precedent with PrecedentId set, or null when the
        /// server returns no record or the call fails.
        /// </summary>
        public async Task<PrecedentUsage> GetPrecedentUsage(string accessToken, string firmId, string precedentId)
        {
            try
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                WebRequest req = WebRequest.Create(_dnsConfigService.PrecedentUsageApi);
                req.Method = "POST";
                req.ContentType = "application/json";

                ApiRequestHelper.ApplyDefaultRequestHeaders(req, accessToken, _tokenService);

                // The variables carry both ids, which the query passes on to getPrecedent.
                var gQuery = new GraphQLQuery {
                    Query = "query getPrecedent($firmId: String, $precedentId: String) {getPrecedent(firmId: $firmId, precedentId: $precedentId){lastUsedVersion lastChoice versionWhenChoiceMade lastUpdateDate userId}}",
                    Variables = new Dictionary<string, object>
                    {
                        { "firmId", firmId },
                        { "precedentId", precedentId },
                        { "operationName", "getPrecedent" }
                    }
                };

                StreamWriter stream = new StreamWriter(req.GetRequestStream());
                stream.Write(JsonConvert.SerializeObject(gQuery));
                stream.Close();

                using (var res = await req.GetResponseAsync()
                    .ConfigureAwait(false))
                {
                    using (var responseStream = res.GetResponseStream())
                    {
                        string result = new StreamReader(responseStream, Encoding.UTF8).ReadToEnd();
                        var response = JsonConvert.DeserializeObject<GetPrecedentsResponse>(result);
                        var precedent = response.Data.GetPrecedent;
                        if (precedent != null)
                        {
                            // The selection omits precedentId, so it is restored from the
                            // argument.
                            precedent.PrecedentId = precedentId;
                            return precedent;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
            return null;
        }

        /// <summary>
        /// Creates a usage record from newPrecedentUsage and returns what the server sends back.
        /// FirmId and UserId come from the arguments, not from the record.
        /// </summary>
        public async Task<PrecedentUsage> CreatePrecedentUsage(string accessToken, string firmId, string userId, PrecedentUsage newPrecedentUsage)
        {
            try
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                WebRequest req = WebRequest.Create(_dnsConfigService.PrecedentUsageApi);
                req.Method = "POST";
                req.ContentType = "application/json";

                ApiRequestHelper.ApplyDefaultRequestHeaders(req, accessToken, _tokenService);

                // Copies the record field by field into the input shape and adds FirmId and
                // UserId, which PrecedentUsage lacks.
                var createPrecedentUsageInput = new CreatePrecedentUsageInput {
                    FirmId = firmId,
                    PrecedentId = newPrecedentUsage.PrecedentId,
                    VersionWhenChoiceMade = newPrecedentUsage.VersionWhenChoiceMade,
                    LastUsedVersion = newPrecedentUsage.LastUsedVersion,
                    LastChoice = newPrecedentUsage.LastChoice,
                    LastUpdateDate = newPrecedentUsage.LastUpdateDate,
                    UserId = userId
                };


                var gQuery = new GraphQLQuery {
                    Query = "mutation createPrecedent($createprecedentinput: CreatePrecedentInput!){createPrecedent(input: $createprecedentinput) {lastUsedVersion lastChoice lastUpdateDate versionWhenChoiceMade userId}}",
                    Variables = new Dictionary<string, object>
                    {
                        {"createprecedentinput", createPrecedentUsageInput},
                        { "operationName", "createPrecedent" }
                    }
                };

                StreamWriter stream = new StreamWriter(req.GetRequestStream());
                stream.Write(JsonConvert.SerializeObject(gQuery));
                stream.Close();

                using (var res = await req.GetResponseAsync()
                    .ConfigureAwait(false))
                {
                    using (var responseStream = res.GetResponseStream())
                    {
                        string result = new StreamReader(responseStream, Encoding.UTF8).ReadToEnd();
                        var response = JsonConvert.DeserializeObject<CreatePrecedentUsageResponse>(result);
                        var precedent = response.Data.CreatePrecedent;
                        // If createPrecedent comes back null, this line throws and the catch
                        // returns null after logging.
                        precedent.PrecedentId = newPrecedentUsage.PrecedentId;
                        return precedent;
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
            return null;
        }
    }
}
