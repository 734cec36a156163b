/*
 * Sets up the Prism module behind the auto-time-activity control. It ties the view name to its
 * view model, registers an AutoMapper mapper that copies the control input onto IContext, and
 * registers singletons for the context and a path service.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.AutoTimeActivityProperties
{
    internal class AutoTimeActivityModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register("AutoTimeActivityUserControl", typeof(AutoTimeActivityUserControlViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<AutoTimeActivityUserControlInput, IContext>();
            });

            // Each resolve builds a new mapper from the one configuration, while the singleton
            // IContext means every resolve in this container gets the same context object.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            containerRegistry.RegisterSingleton<IContext, Context>();
            containerRegistry.RegisterSingleton<ElriZa.Services.Contracts.ILeapPathService, ElriZa.Services.LeapPathService>();
        }
    }
}
