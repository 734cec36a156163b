using System;
using Leap.Common.ApiClient.OAuth;
using Microsoft.Extensions.DependencyInjection;

namespace RenteFen.Client.Common.AuthClient;

public static class ServiceCollectionExtensions
{
    public static void AddAuthClient(this IServiceCollection services, Action<OAuthClientOptions> configure)
    {
        services.Configure(configure);
        // The typed client IAuthClient, made as AuthClient, is registered with the name "leapauth".
        services.AddHttpClient<IAuthClient, AuthClient>("leapauth");
    }
}
