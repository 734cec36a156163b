/*
 * Wraps clients from IHttpClientFactory in typed JSON helpers for GET, PUT, POST and DELETE, for
 * subclasses bound to an ApiClientOptions type. Each call creates a named client from the options'
 * current ClientName, sends the request and checks the status. It then deserializes the body with
 * Newtonsoft.Json, reads it as a string, or hands the response back. A non-success status becomes
 * an ApiClientException, built from an error model read out of the body. Request bodies go out as
 * JsonContent, and the client is disposed when the call ends.
 */
using Microsoft.Extensions.Options;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Leap.Common.ApiClient
{
    public class ApiClientBase<TOptions> : IApiClient where TOptions : ApiClientOptions
    {
        private readonly IHttpClientFactory _httpClientFactory;
        /// <summary>
        /// Read through CurrentValue on each CreateHttpClient call, so a reloaded options instance
        /// is picked up by the next request instead of being fixed at construction.
        /// </summary>
        public IOptionsMonitor<TOptions> Options { get; }
        /// <summary>
        /// Protected, so only subclasses can be built; ServiceCollectionExtensions registers the
        /// subclass as a singleton, so these dependencies live as long as the container.
        /// </summary>
        protected ApiClientBase(IHttpClientFactory httpClientFactory, IOptionsMonitor<TOptions> options)
        {
            _httpClientFactory = httpClientFactory;
            Options = options;
        }

        public HttpClient CreateHttpClient()
        {
            // The name must match the one given to AddHttpClient, which attaches BaseAddress and
            // the retry policy; for a name that was never registered, the factory hands back a
            // plain client with neither.
            return _httpClientFactory.CreateClient(Options.CurrentValue.ClientName);
        }

        /// <summary>
        /// Extension point for custom status handling; by default it throws ApiClientException on a
        /// non-success code. GetJsonAsync, GetJsonStringAsync, both PutJsonAsync overloads, the
        /// generic PostJsonAsync and the DeleteAsync without a body go through it.
        /// </summary>
        protected virtual Task EnsureSuccessStatusCodeAsync(HttpResponseMessage response, CancellationToken cancellationToken = default(CancellationToken))
        {
            return response.EnsureSuccessStatusCodeAsync(cancellationToken);
        }

        public virtual async Task<TResponse> GetJsonAsync<TResponse>(string requestUri, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                // A relative requestUri is resolved against the BaseAddress set from
                // ServiceUrlBase when the factory created this client.
                HttpResponseMessage response = await httpClient.GetAsync(requestUri, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);
                // Runs only after the status check, so the body is deserialized as TResponse only
                // for success codes.
                return await response.Content.DeserializeAsync<TResponse>(cancellationToken);
            }
        }
        public virtual async Task<string> GetJsonStringAsync(string requestUri, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                HttpResponseMessage response = await httpClient.GetAsync(requestUri, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);
                return await response.Content.ReadAsStringAsync();
            }
        }
        public virtual async Task<TResponse> PutJsonAsync<TResponse>(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                JsonContent content = new JsonContent(bodyContent);
                HttpResponseMessage response = await httpClient.PutAsync(requestUri, content, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);
                return await response.Content.DeserializeAsync<TResponse>(cancellationToken);
            }
        }

        public virtual async Task<HttpResponseMessage> PutJsonAsync(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                JsonContent content = new JsonContent(bodyContent);
                HttpResponseMessage response = await httpClient.PutAsync(requestUri, content, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);
                // Gives the caller the raw response, for status or headers, when no typed body is
                // wanted.
                return response;
            }
        }

        public virtual async Task<TResponse> PostJsonAsync<TResponse>(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                JsonContent content = new JsonContent(bodyContent);
                HttpResponseMessage response = await httpClient.PostAsync(requestUri, content, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);
                return await response.Content.DeserializeAsync<TResponse>(cancellationToken);
            }
        }

        public virtual async Task<HttpResponseMessage> PostJsonAsync(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                JsonContent content = new JsonContent(bodyContent);
                HttpResponseMessage response = await httpClient.PostAsync(requestUri, content, cancellationToken);
                await response.EnsureSuccessStatusCodeAsync(cancellationToken);
                return response;
            }
        }
        public virtual async Task<HttpResponseMessage> DeleteAsync(string requestUri, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                HttpResponseMessage response = await httpClient.DeleteAsync(requestUri, cancellationToken);
                await EnsureSuccessStatusCodeAsync(response, cancellationToken);
                return response;
            }
        }

        public virtual async Task<HttpResponseMessage> DeleteAsync(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            using (HttpClient httpClient = CreateHttpClient())
            {
                // HttpClient has no DeleteAsync overload that takes content, so a DELETE with a
                // JSON body is built as an explicit request message and sent through SendAsync.
                HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Delete, requestUri)
                {
                    Content = new JsonContent(bodyContent)
                };
                HttpResponseMessage response = await httpClient.SendAsync(request, cancellationToken);
                await response.EnsureSuccessStatusCodeAsync(cancellationToken);
                return response;
            }
        }
    }
}
