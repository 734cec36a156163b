/*
 * Registers the factory, event manager and sender as singletons. As a result the factory and every
 * LeapEventsService it builds share one EventManager and its processor table.
 */
using Microsoft.Extensions.DependencyInjection;

namespace ElriZa.LeapEventsService
{
    public static class DependencyInjection
    {
        public static IServiceCollection AddLeapEventsServices(this IServiceCollection services)
        {
            services.AddSingleton<ILeapEventsServiceFactory, LeapEventsServiceFactory>();
            services.AddSingleton<IEventManager, EventManager>();
            services.AddSingleton<ILeapEventSender, LeapEventSender>();

            return services;
        }
    }
}
