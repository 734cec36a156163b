/*
 * Fetches precedent files, matter folders, correspondence, document details, matter context and
 * email-to-matter links from the documents API whose base address is _dnsConfigService.DocsApi.
 * Every public method follows the same path. It builds a URL and creates a request. It hands the
 * request to ApiRequestHelper with the caller's access token and _tokenService to get default
 * headers. It sends the request through its own HttpClient. Then it returns either the raw body
 * bytes or the JSON body deserialized with Newtonsoft. Exceptions raised while building, sending
 * or reading a request are caught and logged, and the method falls back to null, or to an empty
 * list in GetEmailMatterInformation. GetMatterCardsAndDefinableTables is the only method that goes
 * through the shared IMemoryCache.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Extensions.Caching.Memory;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Linq;

namespace ElriZa.Services
{
    /// <summary>
    /// Implements IDocsApiService over HTTP. It keeps no state between calls apart from the
    /// injected services, so its methods do not depend on each other or on the order they are
    /// called in.
    /// </summary>
    public class DocsApiService : IDocsApiService
    {
        /// <summary>
        /// Created by LoggerFactory in the constructor rather than injected. It receives every
        /// exception that the methods catch.
        /// </summary>
        private readonly ILogger _logger;
        /// <summary>
        /// Its DocsApi value is the prefix of every URL built here, for example DocsApi +
        /// "/api/v1/documents/{id}".
        /// </summary>
        private readonly IDnsConfigService _dnsConfigService;
        /// <summary>
        /// Read only by GetMatterCardsAndDefinableTables.
        /// </summary>
        private readonly IMemoryCache _memoryCache;
        /// <summary>
        /// Never called directly in this class; it is passed along with the access token to
        /// ApiRequestHelper.ApplyDefaultRequestHeaders on every request.
        /// </summary>
        private readonly ITokenService _tokenService;

        /// <summary>
        /// Placeholders are matter id, last write time, project id, test flag and access token. A new
        /// lastWriteTime gives a new key, so a changed matter is fetched again instead of served
        /// stale.
        /// </summary>
        private const string MatterCardsAndTablesCacheKey = "DocsApiMatterCardsAndDefinableTables_{0}_{1}_{2}_{3}_{4}";

        /// <summary>
        /// Stores the three services exactly as given, without null checks.
        /// </summary>
        public DocsApiService(IDnsConfigService dnsConfigService, IMemoryCache memoryCache, Contracts.ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<DocsApiService>();
            _dnsConfigService = dnsConfigService;
            _memoryCache = memoryCache;
            _tokenService = tokenService;
        }
        /// <summary>
        /// Downloads one stored version of a precedent from the v2 files endpoint, using the
        /// document type as the file extension. For example, latestVersionId "v7", docType "docx"
        /// and a custom or firm precedent give {DocsApi}/api/v2/customprecedents/files/v7.docx.
        /// Returns the body bytes on a success status and null otherwise.
        /// </summary>
        public async Task<byte[]> DownloadPrecedentVersion(string accessToken,string latestVersionId, string docType, bool isCustomOrFirmPrecedent)
        {
            try
            {
                // The flag only switches the path segment, so the id is looked up only in the
                // chosen collection.
                var precedentType = isCustomOrFirmPrecedent ? "customprecedents" : "precedents";
                var apiUrl = $"{ _dnsConfigService.DocsApi}/api/v2/{precedentType}/files/{ latestVersionId}.{ docType}";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);
                httpRequestMessage.Method = HttpMethod.Get;

                // The client is created and disposed on each call, so the body is read inside the
                // using block, before disposal.
                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    // A non-success status falls through to the null return without logging; only
                    // exceptions are logged.
                    if (response.IsSuccessStatusCode)
                    {
                        return response.Content.ReadAsByteArrayAsync().Result;
                    }
                }

            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }
        /// <summary>
        /// Downloads the current file of a precedent from the v1 endpoint by precedent id. For
        /// example, "P1" with the flag false gives {DocsApi}/api/v1/precedents/P1/file. Returns
        /// null on a non-success status or an exception.
        /// </summary>
        public async Task<byte[]> DownloadPrecedent(string accessToken,string precedentId, bool isCustomOrFirmPrecedent)
        {
            try
            {
                var precedentType = isCustomOrFirmPrecedent ? "customprecedents" : "precedents";
                var apiUrl = $"{ _dnsConfigService.DocsApi}/api/v1/{ precedentType}/{precedentId}/file";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);
                httpRequestMessage.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        return response.Content.ReadAsByteArrayAsync().Result;
                    }
                }

            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }

        /// <summary>
        /// Returns the folders of a matter, deserialized as a list. The result is null on failure,
        /// and also when the body is the JSON literal null.
        /// </summary>
        public async Task<List<MatterFolderInfo>> GetMatterFolders(string matterId,string accessToken)
        {
            try
            {
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/matters/{matterId}/folders";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };

                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);

                httpRequestMessage.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        // The body is deserialized as a whole, so a body that is not a JSON array
                        // throws here and is logged, giving null.
                        return JsonConvert.DeserializeObject<List<MatterFolderInfo>>(response.Content.ReadAsStringAsync().Result);
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }

        /// <summary>
        /// Searches only archived matters. A null searchQuery is sent as an empty query= parameter
        /// instead of throwing.
        /// </summary>
        public async Task<List<GetMatterResponse>> GetArchivedMatters(string searchQuery, string accessToken)
        {
            try
            {
                var userAgent = "Example Office Automation";
                // searchQuery is URL-escaped, so a query containing "&" or "#" cannot
                // change the query string.
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/search/matters?query={Uri.EscapeDataString(searchQuery ?? "")}&archivedonly=true";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);
                // This is the only request in the class that adds a User-Agent on top of the
                // default headers.
                httpRequestMessage.Headers.Add("User-Agent", userAgent);
                httpRequestMessage.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        return JsonConvert.DeserializeObject<List<GetMatterResponse>>(response.Content.ReadAsStringAsync().Result);
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }

        /// <summary>
        /// Lists the correspondence entries of a matter as DocumentCorrespondenceInfo objects, or
        /// returns null on failure.
        /// </summary>
        public async Task<List<DocumentCorrespondenceInfo>> GetMatterDocuments(string matterId, string token)
        {
            try
            {
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/matters/{matterId}/correspondences";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, token, _tokenService);

                httpRequestMessage.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        return JsonConvert.DeserializeObject<List<DocumentCorrespondenceInfo>>(response.Content.ReadAsStringAsync().Result);
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }

        /// <summary>
        /// Fetches a single document by id and deserializes it as one DocumentDetails object, not a
        /// list.
        /// </summary>
        public async Task<DocumentDetails> GetDocumentDetails(string documentId, string token)
        {
            try
            {
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/documents/{documentId}";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, token, _tokenService);

                httpRequestMessage.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        return JsonConvert.DeserializeObject<DocumentDetails>(response.Content.ReadAsStringAsync().Result);
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }
        /// <summary>
        /// Same request pattern as DownloadPrecedent, but it targets the /preview path and returns
        /// the preview bytes instead of the file.
        /// </summary>
        public async Task<byte[]> DownloadPrecedentPreview(string accessToken, string precedentId, bool isCustomOrFirmPrecedent)
        {
            try
            {
                var precedentType = isCustomOrFirmPrecedent ? "customprecedents" : "precedents";
                var apiUrl = $"{ _dnsConfigService.DocsApi}/api/v1/{ precedentType}/{precedentId}/preview";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl)
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);
                httpRequestMessage.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        return response.Content.ReadAsByteArrayAsync().Result;
                    }
                }

            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return null;
        }
        /// <summary>
        /// Fetches a matter together with optional project and test-project query parameters. The
        /// result stays null unless a success response is deserialized.
        /// </summary>
        public async Task<MatterContextDTO> GetMatterContext(string accessToken, string matterId,string projectId = null, bool? testProject = false)
        {
            MatterContextDTO matterContext = null;
            try
            {
                // Traced cases: projectId "p1" with testProject true gives
                // ...matters/M1?projectId=p1&testProject=True, because a bool interpolates with a
                // capital letter. With the default values it gives
                // ...matters/M1?testProject=False. With "p1" and null it gives
                // ...matters/M1?projectId=p1&. The projectId is inserted as it is, without
                // escaping.
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/matters/{matterId}?" + $"{(!string.IsNullOrWhiteSpace(projectId) ? $@"projectId={projectId}&": "")}" + $"{(testProject.HasValue ? $"testProject={testProject}" : "")}";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl),
                    Method = HttpMethod.Get
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        var responseBody = response.Content.ReadAsStringAsync().Result;
                        matterContext = JsonConvert.DeserializeObject<MatterContextDTO>(responseBody);
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return matterContext;
        }
        /// <summary>
        /// Returns the distinct ids of the matters that hold a document with the given email
        /// message id. The result is null on failure.
        /// </summary>
        public async Task<List<string>> GetMattersContainingEmail(string accessToken, string internetMessageId)
        {
            List<string> matterIDs = null;
            try
            {
                // The id is HTML-decoded first, because the caller may supply it entity-encoded,
                // for example "&lt;" for "<". The decoded value is URL-escaped before it goes into
                // the query string.
                internetMessageId = HttpUtility.HtmlDecode(internetMessageId);
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/documents/email?internetMessageId={Uri.EscapeDataString(internetMessageId ?? "")}&includeDeleted=false";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl),
                    Method = HttpMethod.Get
                };
                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        var responseBody = response.Content.ReadAsStringAsync().Result;
                        var records = JsonConvert.DeserializeObject<List<DocumentRecordDTO>>(responseBody);
                        // Distinct keeps the first occurrence of each id, so records in matters
                        // M1, M2 and M1 give ["M1", "M2"]. If the body is JSON null, records is
                        // null and Select throws. The exception is caught and logged, and the
                        // method returns null.
                        matterIDs = records.Select(record => record.MatterId).Distinct().ToList();
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return matterIDs;
        }
        /// <summary>
        /// Results are cached for 30 in CacheUtils' unit, keyed on all four inputs. The access
        /// token is part of the key, so a cached entry is served only to the same token.
        /// </summary>
        public async Task<MatterCardsAndDefinableTablesDto> GetMatterCardsAndDefinableTables(string accessToken, string matterId, string lastWriteTime, string projectId = null, bool? testProject = false)
        {
            // The formatting turns null into an empty slot. For example, matterId "M1",
            // lastWriteTime "t1", a null projectId, testProject false and token "tok" give
            // DocsApiMatterCardsAndDefinableTables_M1_t1__False_tok.
            var cacheKey = string.Format(MatterCardsAndTablesCacheKey, matterId, lastWriteTime, projectId, testProject, accessToken);
            // The lambda performs the HTTP request, and CacheUtils decides when it runs. Its
            // exception handling sits inside the lambda, so a failed fetch yields a null value
            // rather than an exception.
            return await CacheUtils.GetOrSetInMemoryCache(_memoryCache, cacheKey, async () =>
            {
                MatterCardsAndDefinableTablesDto matterCardsAndDefinableTables = null;
                try
                {
                    // The query string is built the same way as in GetMatterContext, so the traced
                    // URL forms there apply here after /mattercards-definabletables.
                    var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/matters/{matterId}/mattercards-definabletables?" + $"{(!string.IsNullOrWhiteSpace(projectId) ? $@"projectId={projectId}&" : "")}" + $"{(testProject.HasValue ? $"testProject={testProject}" : "")}";

                    var httpRequestMessage = new HttpRequestMessage
                    {
                        RequestUri = new Uri(apiUrl),
                        Method = HttpMethod.Get
                    };
                    ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);

                    using (var httpClient = new HttpClient())
                    {
                        var response = await httpClient.SendAsync(httpRequestMessage);
                        if (response.IsSuccessStatusCode)
                        {
                            var responseBody = response.Content.ReadAsStringAsync().Result;
                            matterCardsAndDefinableTables = JsonConvert.DeserializeObject<MatterCardsAndDefinableTablesDto>(responseBody);
                        }
                    }
                }
                catch (Exception exception)
                {
                    _logger.Error(exception);
                }

                return matterCardsAndDefinableTables;
            }, 30);
        }
        /// <summary>
        /// Looks up matter information for one email by posting its message id to the batch emails
        /// endpoint. Unlike the other methods, it starts from an empty list.
        /// </summary>
        public async Task<List<EmailMatterInformation>> GetEmailMatterInformation(string accessToken, string internetMessageId)
        {
            // Because the list starts empty, a failed request or an exception returns an empty
            // list rather than null. A success body of JSON null still replaces the list with
            // null.
            List<EmailMatterInformation> emailMatterInformation = new List<EmailMatterInformation>();

            try
            {
                var apiUrl = $"{_dnsConfigService.DocsApi}/api/v1/documents/emails";

                var httpRequestMessage = new HttpRequestMessage
                {
                    RequestUri = new Uri(apiUrl),
                    Method = HttpMethod.Post
                };

                ApiRequestHelper.ApplyDefaultRequestHeaders(httpRequestMessage, accessToken, _tokenService);
                // The id is HTML-decoded in the same way as in GetMattersContainingEmail. It
                // travels in the JSON body, so no URL escaping is needed.
                internetMessageId = HttpUtility.HtmlDecode(internetMessageId);

                // The body is a single-element array, serialized as
                // {"internetMessageIds":["<id>"],"includeDeleted":false}.
                var requestBody = new { internetMessageIds = new[] { internetMessageId }, includeDeleted = false };
                
                httpRequestMessage.Content = new StringContent(JsonConvert.SerializeObject(requestBody), Encoding.UTF8, "application/json");

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(httpRequestMessage);
                    if (response.IsSuccessStatusCode)
                    {
                        var responseBody = await response.Content.ReadAsStringAsync();
                        emailMatterInformation = JsonConvert.DeserializeObject<List<EmailMatterInformation>>(responseBody);
                    }
                }
            }
            catch (Exception exception)
            {
                _logger.Error(exception);
            }

            return emailMatterInformation;
        }

    }
}
