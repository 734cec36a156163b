/*
 * Prism module for the table field properties dialog. Initialisation links
 * TableFieldPropertiesWindow to its view model in the locator. Registration maps IContext to
 * Context, makes Context a singleton, and registers a factory that builds a new IMapper from one
 * shared input-to-Context configuration.
 */
using AutoMapper;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using ElriZa.Robin.Common;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.TableFieldProperties
{
  public class TableFieldPropertiesModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(TableFieldPropertiesWindow), typeof(TableFieldPropertiesWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig => mapperConfig.CreateMap<TableFieldPropertiesInput, Context>());
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
