using System;
using Leap.Common.ApiClient.OAuth;
using Microsoft.Extensions.DependencyInjection;

namespace RenteFen.Client.Common.AuthClient;

public static class ServiceCollectionExtensions
{
    public static void AddAuthClient(this IServiceCollection services, Action<OAuthClientOptions> configure)
    {
        services.Configure(configure);
        // The HttpClient is registered under the IAuthClient type with the name "leapauth".
        services.AddHttpClient<IAuthClient>("leapauth");
    }
}
