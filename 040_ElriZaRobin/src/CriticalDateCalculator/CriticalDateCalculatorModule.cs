/*
 * Registers the calculator's services with the Prism container and binds the window to its view
 * model once the module initializes.
 */
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using AutoMapper;

namespace ElriZa.Robin.CriticalDateCalculator
{
    internal class CriticalDateCalculatorModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register("CriticalDateCalculatorWindow", typeof(CriticalDateCalculatorWindowViewModel));
        }
        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<CriticalDateCalculatorInput, Context>();
            });
            // IContext maps to Context, and Context itself is registered as a singleton.
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // Each IMapper resolve builds a mapper from this one configuration, which maps only
            // input onto Context.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }


}
