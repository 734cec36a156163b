/*
 * Prism module for the apply-container window. It registers Context behind IContext and also as a
 * singleton, adds an AutoMapper mapper that copies ApplyContainerInput onto Context, and links the
 * ApplyContainerWindow view name to its view model.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.ApplyContainer
{
    public class ApplyContainerModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            IRegionManager _regionManager = containerProvider.Resolve<IRegionManager>();

            ViewModelLocationProvider.Register("ApplyContainerWindow", typeof(ApplyContainerWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            MapperConfiguration automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ApplyContainerInput, Context>();
            });
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // Each resolve builds a mapper from the single configuration created above. The window
            // uses it to copy its input into the resolved context.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
