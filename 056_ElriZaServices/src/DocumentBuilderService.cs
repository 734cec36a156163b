/*
 * Calls the document builder's HTTP API to write custom XML parts, either whole or partially. Each
 * method builds a PUT to a fixed path under the configured base URL and adds the default headers
 * from ApiRequestHelper using the access token and token service. It sends the request serialized
 * as UTF-8 JSON and deserializes the reply on a success status. Any other status throws an
 * ApplicationException whose message is the raw response body.
 */
using ElriZa.Core.DTOs;
using ElriZa.Services.Contracts;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class DocumentBuilderService : IDocumentBuilderService
    {
        private string _docbuilderUrl;
        private readonly ITokenService _tokenService;

        /// <summary>
        /// Only the token service is checked for null; the base URL is kept as given, so a null or
        /// relative value fails later, at TrimEnd or new Uri, on the first request.
        /// </summary>
        public DocumentBuilderService(string docBuilderBaseUrl, ITokenService tokenService)
        {
            this._docbuilderUrl = docBuilderBaseUrl;
            this._tokenService = tokenService ?? throw new ArgumentNullException(nameof(tokenService));
        }
        public async Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsAsync(string accessToken, UpdateCustomXmlPartsRequest request, bool useRenraRiaServices, string totp = null)
        {
            // TrimEnd strips any trailing run of slashes and spaces so the joined path has a
            // single slash, e.g. a base ending in "svc/ " becomes "svc/api/customxmlparts".
            string url = _docbuilderUrl.TrimEnd('/', ' ') + "/api/customxmlparts";

            var httpRequestMessage = new HttpRequestMessage
            {
                RequestUri = new Uri(url),
                Method = HttpMethod.Put
            };

            ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);

            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            httpRequestMessage.Content = content;

            // A new HttpClient is created and disposed per call; the body is read before the
            // status check so its text is available for the exception.
            using (var httpClient = new HttpClient())
            {
                var response = await httpClient.SendAsync(httpRequestMessage).ConfigureAwait(false);
                var responseContent = response.Content.ReadAsStringAsync().Result;
                if (response.IsSuccessStatusCode)
                {
                    return JsonConvert.DeserializeObject<UpdateCustomXmlPartsResponse>(responseContent);
                }
                throw new ApplicationException(responseContent);
            }
        }

        /// <summary>
        /// Same as UpdateCustomXmlPartsAsync but targets the "/partial" endpoint. The
        /// useRenraRiaServices and totp parameters are not read here.
        /// </summary>
        public async Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialAsync(string accessToken, UpdateCustomXmlPartsPartialRequest request, bool useRenraRiaServices, string totp = null)
        {
            string url = _docbuilderUrl.TrimEnd('/', ' ') + "/api/customxmlparts/partial";

            var httpRequestMessage = new HttpRequestMessage
            {
                RequestUri = new Uri(url),
                Method = HttpMethod.Put
            };

            ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);

            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            httpRequestMessage.Content = content;

            using (var httpClient = new HttpClient())
            {
                var response = await httpClient.SendAsync(httpRequestMessage).ConfigureAwait(false);
                var responseContent = response.Content.ReadAsStringAsync().Result;
                if (response.IsSuccessStatusCode)
                {
                    return JsonConvert.DeserializeObject<UpdateCustomXmlPartsPartialResponse>(responseContent);
                }
                throw new ApplicationException(responseContent);
            }
        }
    }
}
