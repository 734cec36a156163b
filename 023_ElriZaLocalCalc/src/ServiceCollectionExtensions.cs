using ElriZa.LocalCalc.Contracts;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using System;
using ValbeLio.Api;

namespace ElriZa.LocalCalc
{
    /// <summary>
    /// Registers one engine client per call, each with its own options and a communicator on its own pipe.
    /// </summary>
    public static class ServiceCollectionExtensions
    {
        public static IServiceCollection AddNamedPipeJsEngineService(this IServiceCollection services, Action<ServiceOptions> configure)
        {
            return AddJsEngineService(services, configure, pipe => new NamedPipeCalcServiceCommunicator(pipe));
        }

        public static IServiceCollection AddHttpViaNamedPipeJsEngineService(this IServiceCollection services, Action<ServiceOptions> configure)
        {
            return AddJsEngineService(services, configure, pipe => new HttpViaNamedPipeCalcServiceCommunicator(pipe));
        }

        private static IServiceCollection AddJsEngineService(IServiceCollection services, Action<ServiceOptions> configure, Func<string, ICalcServiceCommunicator> communicator)
        {
            var options = new ServiceOptions();
            configure(options);
            services.AddSingleton(communicator(options.Pipe));
            services.TryAddSingleton<ICalcRequestFactory, CalcRequestFactory>();
            services.TryAddSingleton<CalcServiceCommunicatorFactory>();
            services.AddSingleton<IEngineService>(sp => new LocalCalcEngineService(options,
                sp.GetRequiredService<CalcServiceCommunicatorFactory>(), sp.GetRequiredService<ICalcRequestFactory>()));
            return services;
        }
    }
}
