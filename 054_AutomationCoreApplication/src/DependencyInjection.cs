using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace AutomationCore.Application
{
    public static class DependencyInjection
    {
        /// <summary>
        /// Registers the MediatR handlers and the AutoMapper profile of this assembly; returns the
        /// same collection it was given, so calls can be chained.
        /// </summary>
        public static IServiceCollection AddApplication(this IServiceCollection services, IConfiguration configuration)
        {
            services.AddMediatR(cfg => cfg.RegisterServicesFromAssembly(typeof(DependencyInjection).Assembly));
            services.AddAutoMapper(typeof(DependencyInjection));
            return services;
        }
    }
}
