/*
 * Contract for typed JSON calls against one service; ApiClientBase implements it, and it is
 * registered in dependency injection under the interface type.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Leap.Common.ApiClient
{
    public interface IApiClient
    {
        /// <summary>
        /// Hands out a client for the service, for requests that the helper methods do not cover.
        /// </summary>
        HttpClient CreateHttpClient();
        Task<TResponse> GetJsonAsync<TResponse>(string requestUri, CancellationToken cancellationToken = default(CancellationToken));
        Task<string> GetJsonStringAsync(string requestUri, CancellationToken cancellationToken = default(CancellationToken));
        Task<TResponse> PutJsonAsync<TResponse>(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken));
        /// <summary>
        /// The non-generic PUT, POST and DELETE overloads return the response itself instead of a
        /// deserialized body.
        /// </summary>
        Task<HttpResponseMessage> PutJsonAsync(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken));
        Task<TResponse> PostJsonAsync<TResponse>(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken));
        Task<HttpResponseMessage> PostJsonAsync(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken));
        Task<HttpResponseMessage> DeleteAsync(string requestUri, CancellationToken cancellationToken = default(CancellationToken));
        /// <summary>
        /// Kept apart from the DELETE without a body, because a body needs an explicit request
        /// message.
        /// </summary>
        Task<HttpResponseMessage> DeleteAsync(string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken));
    }
}
