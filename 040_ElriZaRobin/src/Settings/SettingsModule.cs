/*
 * Prism module. Initialisation links SettingsWindow to its view model in the locator. Registration
 * maps IContext to Context, makes Context a singleton, and registers a factory that builds a new
 * IMapper from one shared SettingsInput-to-Context configuration on each resolve.
 */
using AutoMapper;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using ElriZa.Robin.Common;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.Settings
{
    public class SettingsModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(SettingsWindow), typeof(SettingsWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig => mapperConfig.CreateMap<SettingsInput, Context>());
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
