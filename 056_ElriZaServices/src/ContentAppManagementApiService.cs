/*
 * Reads from the content app management API, whose base URL comes from IDnsConfigService on every
 * call. Both requests get their default headers from ApiRequestHelper using the caller's access
 * token and the token service. Any exception is logged and replaced with an empty result (an empty
 * JArray or an empty string), so callers see a failure the same way as an empty response.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services
{
    public class ContentAppManagementApiService : IContentAppManagementApiService
    {
        private readonly ILogger _logger;
        private readonly IDnsConfigService _dnsConfigService;
        private readonly ITokenService _tokenService;

        public ContentAppManagementApiService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<ContentAppManagementApiService>();
            _dnsConfigService = dnsConfigService;
            _tokenService = tokenService;
        }

        /// <summary>
        /// The bool is interpolated as "True" or "False", giving for example
        /// /api/v1/app?showArchived=False.
        /// </summary>
        public JArray GetContentAppsList(string accessToken, bool showArchived)
        {
            try
            {
                var webRequest = WebRequest.Create($"{_dnsConfigService.ContentAppManagementApi}/api/v1/app?showArchived={showArchived}");
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";

                // For HTTP requests, GetResponse throws WebException on error status codes. That
                // exception is caught below and turns into an empty array.
                using (Stream strem = webRequest.GetResponse().GetResponseStream()) 
                {
                    StreamReader reader = new StreamReader(strem, Encoding.UTF8);
                    // The body must be a JSON array. Any other JSON shape throws, which is logged
                    // and returns an empty array.
                    return JArray.Parse(reader.ReadToEnd());
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return new JArray();
        }

        public async Task<string> GetContentAppXml(string accessToken, string id)
        {
            try
            {
                // The URL is the base address followed by /api/v1/xml/ and the id exactly as
                // given.
                var webRequest = WebRequest.Create($"{ _dnsConfigService.ContentAppManagementApi + "/api/v1/xml/" + id}");
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";

                // ConfigureAwait(false) lets the rest of the method continue without returning to
                // the caller's synchronization context. The body itself is then read
                // synchronously.
                using (Stream strem = (await webRequest.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                { 
                    StreamReader reader = new StreamReader(strem, Encoding.UTF8);
                    return reader.ReadToEnd();
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return string.Empty;
        }
    }
}
