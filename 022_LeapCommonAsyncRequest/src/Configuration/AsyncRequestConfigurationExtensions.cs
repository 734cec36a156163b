using Leap.Common.AsyncRequest.Models;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using System;

namespace Leap.Common.AsyncRequest.Configuration
{
    /// <summary>
    /// These methods extends IServiceCollection class with AsyncRequest service configuration and registration.
    /// </summary>
    public static class AsyncRequestConfigurationExtensions
    {
        /// <summary>
        /// This is a preferred way to register this service since on aws we will use IAM roles with no need to configure creds.
        /// </summary>
        public static void AddAsyncRequest(this IServiceCollection services, IConfiguration conf, string sectionName)
        {
            services.AddOptions();
            services.Configure<AsyncRequestRepoConfig>(conf.GetSection(sectionName));
            services.AddSingleton<IAsyncRequestRepository, DynamoDBAsyncRequestRepository>();          
        }

        /// <summary>
        /// This is a rather fall back method that explicit returns configuration required to access DynamoDb async request table.
        /// </summary>
        public static void AddAsyncRequest(this IServiceCollection services, Func<AsyncRequestRepoConfig> getConfig)
        {
            services.AddOptions();
            var config = getConfig.Invoke();

            services.Configure<AsyncRequestRepoConfig>(o =>
            {
                o.TableName = config.TableName;
                o.AccessKey = config.AccessKey;
                o.SecretKey = config.SecretKey;
                o.UseRoleBasedSecurity = config.UseRoleBasedSecurity;
                o.Env = config.Env;
                o.AWSRegion = config.AWSRegion;
                o.TimeoutInSeconds = config.TimeoutInSeconds;
            });
            services.AddSingleton<IAsyncRequestRepository, DynamoDBAsyncRequestRepository>();
        }
    }
}
