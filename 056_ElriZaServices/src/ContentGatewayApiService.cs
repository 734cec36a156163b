/*
 * Reads precedent and matter-type data from the content gateway REST API. Each call is a JSON GET
 * on the configured ContentGatewayApi base address, with default headers applied from the access
 * token and token service. Each method reads the whole response as UTF-8 and deserializes it with
 * Json.NET. Any exception, including the WebException that GetResponseAsync raises for an HTTP
 * error status, is logged and the method returns null. Callers therefore get null rather than an
 * exception on failure. Beyond its injected logger, DNS config and token service, the class keeps
 * no state between calls.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services
{
    public class ContentGatewayApiService : IContentGatewayApiService
    {
        private readonly ILogger _logger;
        private readonly IDnsConfigService _dnsConfigService;
        private readonly ITokenService _tokenService;

        public ContentGatewayApiService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<ContentGatewayApiService>();
            _dnsConfigService = dnsConfigService;
            _tokenService = tokenService;
        }

        /// <summary>
        /// Returns the deserialized precedent, or null after logging if the request or parsing
        /// fails.
        /// </summary>
        public async Task<ContentGatewayPrecedentInfo> GetPrecedentInfo(string accessToken, string precedentId)
        {
            try
            {
                // The URL is the base address plus "/api/v1/precedents/" plus precedentId inserted
                // as given.
                var request = WebRequest.Create(_dnsConfigService.ContentGatewayApi + $"/api/v1/precedents/{precedentId}");
                request.Method = "GET";
                request.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, accessToken, _tokenService);

                // ConfigureAwait(false) lets the rest of the method continue without returning to
                // the caller's synchronization context.
                using (var stream = (await request.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                using (StreamReader reader = new StreamReader(stream, System.Text.Encoding.UTF8))
                {
                    return JsonConvert.DeserializeObject<ContentGatewayPrecedentInfo>(reader.ReadToEnd());
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return null;
        }

        /// <summary>
        /// Calls the same precedent endpoint as GetPrecedentInfo and picks one entry from its
        /// documentVersions array rather than calling a version-specific endpoint.
        /// </summary>
        public async Task<ContentGatewayPrecedentVersionInfo> GetPrecedentVersionInfo(string accessToken, string precedentId, string versionId)
        {
            try
            {
                var request = WebRequest.Create(_dnsConfigService.ContentGatewayApi + $"/api/v1/precedents/{precedentId}");
                request.Method = "GET";
                request.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, accessToken, _tokenService);

                using (var stream = (await request.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                using (StreamReader reader = new StreamReader(stream, System.Text.Encoding.UTF8))
                {
                    var obj = JsonConvert.DeserializeObject<JObject>(reader.ReadToEnd());
                    // Each version's id is compared as a string with versionId. If none match,
                    // item is null, reading item["type"] throws, and the catch returns null.
                    var item = obj["documentVersions"].Children().Where(v => v["id"].ToString() == versionId).FirstOrDefault();
                    // Id and PrecedentId echo the arguments; only Type is read from the response.
                    return new ContentGatewayPrecedentVersionInfo()
                    {
                        Id = versionId,
                        PrecedentId = precedentId,
                        Type = item["type"].ToString()
                    };
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return null;
        }

        /// <summary>
        /// Returns the array from the precedent's "/children" endpoint, or null after logging any
        /// failure.
        /// </summary>
        public async Task<ContentGatewayPrecedentInfo[]> GetPrecedentChildren(string accessToken, string precedentId)
        {
            try
            {
                var request = WebRequest.Create(_dnsConfigService.ContentGatewayApi + $"/api/v1/precedents/{precedentId}/children");
                request.Method = "GET";
                request.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, accessToken, _tokenService);

                using (var stream = (await request.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                using (StreamReader reader = new StreamReader(stream, System.Text.Encoding.UTF8))
                {
                    return JsonConvert.DeserializeObject<ContentGatewayPrecedentInfo[]>(reader.ReadToEnd());
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return null;
        }

        /// <summary>
        /// Same pattern as GetPrecedentChildren, but the URL is keyed by matter type:
        /// "/api/v1/mattertypes/{matterTypeId}/precedents".
        /// </summary>
        public async Task<ContentGatewayPrecedentInfo[]> GetMatterTypeChildren(string accessToken, string matterTypeId)
        {
            try
            {
                var request = WebRequest.Create(_dnsConfigService.ContentGatewayApi + $"/api/v1/mattertypes/{matterTypeId}/precedents");
                request.Method = "GET";
                request.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, accessToken, _tokenService);

                using (var stream = (await request.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                using (StreamReader reader = new StreamReader(stream, System.Text.Encoding.UTF8))
                {
                    return JsonConvert.DeserializeObject<ContentGatewayPrecedentInfo[]>(reader.ReadToEnd());
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return null;
        }
    }
}
