using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace AutomationCore.Application
{
    public static class DependencyInjection
    {
        /// <summary>
        /// Returns the same collection it was given, so calls can be chained.
        /// </summary>
        public static IServiceCollection AddApplication(this IServiceCollection services, IConfiguration configuration)
        {
            return services;
        }
    }
}
