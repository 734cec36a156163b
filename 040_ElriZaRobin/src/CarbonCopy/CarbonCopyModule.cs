/*
 * Sets up dependency injection for the carbon-copy window: it binds the window's view model by
 * name, registers the Context that receives the input, and builds an AutoMapper configuration for
 * the input and card types.
 */
using AutoMapper;
using ElriZa.Robin.CarbonCopy.Models;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Models;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.CarbonCopy
{
    public class CarbonCopyModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register("CarbonCopyWindow", typeof(CarbonCopyWindowViewModel));
        }
        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<CarbonCopyInput, Context>();
                mapperConfig.CreateMap<CardInfo, CCCardInfo>();
                mapperConfig.CreateMap<TableCardInfo, CCTableCardInfo>();
            });
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // Each resolve of IMapper runs this factory and builds a mapper from the one
            // configuration created above.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
