/*
 * Registers the infrastructure services as singletons. Every hub instance and API caller therefore
 * shares one connection list, one message cache and one pipe client and server pair for the life
 * of the process.
 */
using AutomationCore.Application;
using AutomationCore.Infrastructure.Interfaces;
using AutomationCore.Infrastructure.Services;
using AutomationCore.Infrastructure.Services.Pipe;
using AutomationCore.Infrastructure.Services.SignalR;
using Microsoft.Extensions.DependencyInjection;

namespace AutomationCore.Infrastructure;

public static class DependencyInjection
{
    public static IServiceCollection AddInfrastructure(this IServiceCollection services)
    {
        // public services
        services.AddSingleton<IAPIMessageService, SignalRAPIMessageService>();

        // One instance holds the only background sending thread and pipe server; a second
        // registration would open competing pipes.
        services.AddSingleton<IPipeMessageService, LeapPipeMessageService>();

        services.AddSingleton<IConnectionManager, ConnectionManager>();
        services.AddSingleton<IMessageCacheManager, MessageCacheManager>();
        services.AddSingleton<ISignalRService, SignalRService>();
        services.AddSingleton<IAutomationCoreProcessService, AutomationCoreProcessService>();
        services.AddSingleton<ILeapPipeSetupService, LeapPipeSetupService>();
        return services;
    }
}
