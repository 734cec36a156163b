/*
 * Prism module for the import-template window, with Prism calling RegisterTypes before
 * OnInitialized. Registration builds one AutoMapper configuration that maps the window input onto
 * IContext, then registers the context and a mapper factory. Initialization registers the window's
 * view model under the view name.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.ImportTemplate
{
    public class ImportTemplateModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            var regionManager = containerProvider.Resolve<IRegionManager>();
            ViewModelLocationProvider.Register("ImportTemplateWindow", typeof(ImportTemplateWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ImportTemplateInput, IContext>();
            });

            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // The factory builds mappers from the single configuration captured above.
            containerRegistry.Register<IMapper>(() => { return automapperConfig.CreateMapper(); });
        }
    }
}
