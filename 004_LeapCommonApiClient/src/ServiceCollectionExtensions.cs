/*
 * Registers an API client for dependency injection: it binds the options, ties them to a named
 * HttpClient and adds the implementation as a singleton. All overloads end in the one that takes a
 * client name and a configure action. The shorter ones default the name to the interface's full
 * type name, and the IConfiguration ones bind a configuration section first. The named HttpClient
 * gets an exponential retry policy for transient errors and a BaseAddress taken from the options.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using Microsoft.Extensions.Options;
using Polly;
using System;
using System.Net.Http;

namespace Leap.Common.ApiClient
{
    public static class ServiceCollectionExtensions
    {
        public static IHttpClientBuilder AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(
          this IServiceCollection services,
          IConfiguration configuration)
          where TApiClient : class, IApiClient
          where TApiClientImpl : ApiClientBase<TApiClientOptions>, TApiClient
          where TApiClientOptions : ApiClientOptions
        {
            return services.AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(typeof(TApiClient).FullName, configuration);
        }
        public static IHttpClientBuilder AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(
          this IServiceCollection services, 
          string httpClientName,
          IConfiguration configuration) 
          where TApiClient : class, IApiClient 
          where TApiClientImpl : ApiClientBase<TApiClientOptions>, TApiClient 
          where TApiClientOptions : ApiClientOptions
        {

            // Binds the section named after the options class itself, so an options class named
            // PaymentsOptions reads the section PaymentsOptions; the empty action passed on adds
            // nothing.
            services.Configure<TApiClientOptions>(configuration.GetSection(typeof(TApiClientOptions).Name));
            return services.AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(httpClientName, opt=> { });
        }

        public static IHttpClientBuilder AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(
          this IServiceCollection services,
          Action<TApiClientOptions> configure)
          where TApiClient : class, IApiClient
          where TApiClientImpl : ApiClientBase<TApiClientOptions>, TApiClient
          where TApiClientOptions : ApiClientOptions
        {
            return services.AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(typeof(TApiClient).FullName, configure);
        }

        public static IHttpClientBuilder AddLeapApiClient<TApiClient, TApiClientImpl, TApiClientOptions>(
          this IServiceCollection services, 
          string httpClientName,
          Action<TApiClientOptions> configure) 
          where TApiClient : class, IApiClient 
          where TApiClientImpl : ApiClientBase<TApiClientOptions>, TApiClient 
          where TApiClientOptions : ApiClientOptions
        {

            services.Configure<TApiClientOptions>(configure)
                    .PostConfigure<TApiClientOptions>(opt => opt.ClientName = httpClientName)
                    .TryAddSingleton<TApiClient, TApiClientImpl>();

            return services.AddHttpClient(httpClientName)
                  .AddTransientHttpErrorPolicy(c =>
                      c.WaitAndRetryAsync(3, retry => TimeSpan.FromSeconds(Math.Pow(2, retry))))
                  .ConfigureHttpClient((Action<IServiceProvider, HttpClient>)ConfigureServiceUrl<TApiClientOptions>);
        }
        private static void ConfigureServiceUrl<TApiClientOptions>(IServiceProvider serviceProvider,
          HttpClient client)
          where TApiClientOptions : ApiClientOptions
        {
            // Runs each time the factory creates this named client, so a changed ServiceUrlBase
            // applies to clients created after the change.
            var options = serviceProvider.GetRequiredService<IOptionsMonitor<TApiClientOptions>>();
            var clientOptions = options.CurrentValue;
            client.BaseAddress = clientOptions.ServiceUrlBase;
        }
    }
}
