/*
 * Keeps extension-method entry points for IApiClient, and each one passes its arguments unchanged
 * to the interface member of the same name. C# prefers an instance member over an extension
 * method, so client.GetJsonAsync(...) already binds to the interface. These wrappers are reached
 * only through a static call such as ApiClientExtensions.GetJsonAsync(client, uri).
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Leap.Common.ApiClient
{
    public static class ApiClientExtensions
    {
        [Obsolete("Use instance method")]
        public static Task<TResponse> GetJsonAsync<TResponse>(this IApiClient client, string requestUri, CancellationToken cancellationToken = default(CancellationToken))
        {
            // This binds to IApiClient.GetJsonAsync and not back to this method, because the
            // interface member takes precedence, so the forwarding does not recurse.
            return client.GetJsonAsync<TResponse>(requestUri, cancellationToken);
        }
        [Obsolete("Use instance method")]
        public static Task<TResponse> PutJsonAsync<TResponse>(this IApiClient client, string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.PutJsonAsync<TResponse>(requestUri, bodyContent, cancellationToken);
        }
        [Obsolete("Use instance method")]
        public static Task<HttpResponseMessage> PutJsonAsync(this IApiClient client, string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.PutJsonAsync(requestUri, bodyContent, cancellationToken);
        }
        [Obsolete("Use instance method")]
        public static Task<TResponse> PostJsonAsync<TResponse>(this IApiClient client, string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.PostJsonAsync<TResponse>(requestUri, bodyContent, cancellationToken);
        }

        [Obsolete("Use instance method")]
        public static Task<HttpResponseMessage> PostJsonAsync(this IApiClient client, string requestUri, object bodyContent, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.PostJsonAsync(requestUri, bodyContent, cancellationToken);
        }
        /// <summary>
        /// There is no wrapper for GetJsonStringAsync or for the DELETE overload with a body; those
        /// are called on the interface directly.
        /// </summary>
        [Obsolete("Use instance method")]
        public static Task<HttpResponseMessage> DeleteAsync(this IApiClient client, string requestUri, CancellationToken cancellationToken = default(CancellationToken))
        {
            return client.DeleteAsync(requestUri, cancellationToken);
        }
    }
}
