/*
 * Calls a documents REST API for cards, definable tables, matter packages and document files,
 * using the bearer-style access token each caller passes in. The base URL comes from
 * ApiSettings.DocsApi. Every method builds a new RestSharp client and request through
 * RestSharpExtensions, sends it, and maps a non-successful response to null, an empty string or
 * false instead of throwing. Only GetDocumentByVersionFileName also turns exceptions into null;
 * the others let them reach the caller.
 */
using ElriZa.WriteBack.Services.Contracts;
using System;
using System.Threading.Tasks;
using ElriZa.Core.Config;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using RestSharp;

namespace ElriZa.WriteBack.Services
{
    public class DocsApiService : IDocsApiService
    {
        private readonly IOptions<ApiSettings> _apiSettings;
        /// <summary>
        /// Read once in the constructor, so each instance keeps the URL it was created with.
        /// </summary>
        private readonly string _apiUrl;

        public DocsApiService(IOptions<ApiSettings> apiSettings)
        {
            _apiSettings = apiSettings;
            _apiUrl = _apiSettings.Value.DocsApi;
        }
        
        /// <summary>
        /// Returns null for a non-successful response; otherwise the body is deserialized without a
        /// concrete type, giving Json.NET's generic JSON representation.
        /// </summary>
        public async Task<object> GetCard(string accessToken, string cardId)
        {
            try
            {
                var path = $"api/v1/cards/{cardId}";
                var apiClient = RestSharpExtensions.CreateClient(_apiUrl);
                var apiRequest = RestSharpExtensions.CreateRequest(path, Method.Get, accessToken, null);
                var apiResponse = await apiClient.ExecuteAsync(apiRequest);
                if (!apiResponse.IsSuccessful)
                {
                    return null;
                }

                var content = apiResponse.Content;
                return JsonConvert.DeserializeObject<object>(content);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// definableTable is sent as the request body exactly as given, so it must already be
        /// serialized; the API's response body is returned, or an empty string on failure.
        /// </summary>
        public async Task<string> SaveDefinableTable(string accessToken, string matterId, string definableTable)
        {
            try
            {
                var path = $"api/v1/matters/{matterId}/definables";
                var apiClient = RestSharpExtensions.CreateClient(_apiUrl);
               
                var apiRequest = RestSharpExtensions.CreateRequest(path, Method.Put, accessToken, definableTable);
                
                var apiResponse = await apiClient.ExecuteAsync(apiRequest);

                return !apiResponse.IsSuccessful ?  string.Empty : apiResponse.Content;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Only the success flag is returned; the response body is not read.
        /// </summary>
        public async Task<bool> DeleteDefinableTable(string accessToken, string matterId, string tableId, string order)
        {
            try
            {
                // order is appended as a query-string value as passed.
                var path = $"api/v1/matters/{matterId}/definables/{tableId}?order={order}";
                var apiClient = RestSharpExtensions.CreateClient(_apiUrl);
                var apiRequest = RestSharpExtensions.CreateRequest(path, Method.Delete, accessToken, null);
               
                var apiResponse = await apiClient.ExecuteAsync(apiRequest);

                return apiResponse.IsSuccessful;

            }
            catch (Exception)
            {
                throw;
            }
        }

        public async Task<string> SaveMatterPackage(string accessToken, object matterPackageData)
        {
            try
            {
                var path = $"api/v1/matterpackages";
                var apiClient = RestSharpExtensions.CreateClient(_apiUrl);
                // Unlike SaveDefinableTable, this method serializes the payload itself.
                var body = JsonConvert.SerializeObject(matterPackageData);

                var apiRequest = RestSharpExtensions.CreateRequest(path, Method.Post, accessToken, body);
                
                var apiResponse = await apiClient.ExecuteAsync(apiRequest);

                return !apiResponse.IsSuccessful ? string.Empty : apiResponse.Content;
            }
            catch (Exception)
            {
                throw;
            }
        }
        
        public async Task<byte[]> GetDocumentByVersionFileName(string accessToken, string documentVersionFileName,
            bool convertToPdf)
        {
            try
            {
                var path = $"api/v1/docfiles/{documentVersionFileName}";
                // With convertToPdf the API is asked for a PDF rendering through the format query
                // parameter.
                if (convertToPdf)
                    path += "?format=pdf";
                var apiClient = RestSharpExtensions.CreateClient(_apiUrl);
                var apiRequest = RestSharpExtensions.CreateRequest(path, Method.Get, accessToken, null);
                var apiResponse = await apiClient.ExecuteAsync(apiRequest);
                if (!apiResponse.IsSuccessful)
                {
                    return null;
                }

                // The raw body bytes are returned unparsed.
                return apiResponse.RawBytes;
            }
            catch (Exception)
            {
                // Here exceptions also yield null, so callers see the same result for a failed
                // call and for a thrown error.
                return null;
            }
        }
    }
}
