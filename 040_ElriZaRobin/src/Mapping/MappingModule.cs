/*
 * Wires the mapping feature into Prism. RegisterTypes fills the container with the shared context,
 * the input contract, the facade service, one MappingViewModel and an AutoMapper mapper.
 * OnInitialized then puts MappingUserControl into its named region and ties the MappingWindow and
 * MappingUserControl view names to their view models.
 */
using AutoMapper;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.Facade;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.Mapping
{
    public class MappingModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            containerProvider.Resolve<IRegionManager>().RegisterViewWithRegion("ParameterMappingUserControlRegion", typeof(MappingUserControl));
            ViewModelLocationProvider.Register("MappingWindow", typeof(MappingWindowViewModel));
            ViewModelLocationProvider.Register("MappingUserControl", typeof(MappingViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {

            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // Copies a caller's MappingInput onto the shared context, matching members by
                // name; the second map lets the context be copied on into an
                // IMappingInputContract.
                mapperConfig.CreateMap<MappingInput, IContext>();
                mapperConfig.CreateMap<IContext, IMappingInputContract>();
            });
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            containerRegistry.Register<IMappingInputContract, MappingInputContract>().RegisterSingleton<MappingInputContract>();
            containerRegistry.Register<IUIApplicationFacadeService, UIApplicationFacadeService>().RegisterSingleton<UIApplicationFacadeService>();
            containerRegistry.Register<MappingViewModel>().RegisterSingleton<MappingViewModel>();
            // The factory runs on each resolve, so every IMapper handed out is new but built from
            // this one configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
