using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Leap.Common.ApiClient;
using Leap.Common.ApiClient.OAuth;
using Leap.SyncMessage.Common.Models.Read;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

namespace Leap.SyncMessage.Client
{
    /// <summary>
    /// Reads the sync messages queued on the sync-message API for one instance and acknowledges them.
    /// </summary>
    public interface ISyncMessageReadClient : IApiClient
    {
        /// <summary>
        /// The oldest waiting messages of the instance, at most count of them.
        /// </summary>
        Task<IList<Message>> GetInstanceMessagesAsync(Guid instanceId, int count, CancellationToken cancellationToken = default(CancellationToken));

        /// <summary>
        /// Marks the message as handled, so the API does not hand it out again.
        /// </summary>
        Task AckAsync(Guid messageId, CancellationToken cancellationToken = default(CancellationToken));
    }

    public class SyncMessageReadClientOptions : ApiClientOptions
    {
    }

    public class SyncMessageReadClient : ApiClientBase<SyncMessageReadClientOptions>, ISyncMessageReadClient
    {
        public SyncMessageReadClient(IHttpClientFactory httpClientFactory, IOptionsMonitor<SyncMessageReadClientOptions> options)
            : base(httpClientFactory, options)
        {
        }

        public Task<IList<Message>> GetInstanceMessagesAsync(Guid instanceId, int count, CancellationToken cancellationToken = default(CancellationToken))
        {
            return GetJsonAsync<IList<Message>>($"api/v1/instances/{instanceId}/messages?count={count}", cancellationToken);
        }

        public Task AckAsync(Guid messageId, CancellationToken cancellationToken = default(CancellationToken))
        {
            return PostJsonAsync($"api/v1/messages/{messageId}/ack", new { MessageId = messageId }, cancellationToken);
        }
    }

    /// <summary>
    /// Puts the token the factory gives at the time of each request into its Authorization header.
    /// </summary>
    internal class OAuthTokenHandler : DelegatingHandler
    {
        private readonly Func<OAuthToken> _tokenFactory;

        public OAuthTokenHandler(Func<OAuthToken> tokenFactory)
        {
            _tokenFactory = tokenFactory;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var token = _tokenFactory();
            if (token != null && !string.IsNullOrEmpty(token.AccessToken))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue(token.TokenType ?? "Bearer", token.AccessToken);
            }
            return base.SendAsync(request, cancellationToken);
        }
    }

    public static class SyncMessageClientServiceCollectionExtensions
    {
        public static IHttpClientBuilder AddLeapSyncMessageReadClient(this IServiceCollection services,
            Action<SyncMessageReadClientOptions> configure, Func<OAuthToken> tokenFactory)
        {
            return services.AddLeapApiClient<ISyncMessageReadClient, SyncMessageReadClient, SyncMessageReadClientOptions>(configure)
                .AddHttpMessageHandler(() => new OAuthTokenHandler(tokenFactory));
        }
    }
}
