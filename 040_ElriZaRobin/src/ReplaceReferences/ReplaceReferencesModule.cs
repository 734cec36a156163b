/*
 * Prism module for the replace-references window. At registration it builds an AutoMapper
 * configuration that copies ReplaceReferencesInput into Context, then registers Context as the
 * IContext implementation, as a singleton, and as a mapper factory. At initialisation it links the
 * window's name to its view model for view-model location.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.ReplaceReferences
{
    public class ReplaceReferencesModule : BaseModule, Prism.Modularity.IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {

            IRegionManager regionManager = containerProvider.Resolve<IRegionManager>();

            ViewModelLocationProvider.Register(nameof(ReplaceReferencesWindow), typeof(ReplaceReferencesWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {

            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ReplaceReferencesInput, Context>();
            });
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // Each resolve of IMapper runs this factory, which builds a new mapper from the one
            // configuration created above.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
