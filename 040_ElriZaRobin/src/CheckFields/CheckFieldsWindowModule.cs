/*
 * Sets up the check-fields module: it ties the window to its view model by name and registers the
 * context type and a mapper that copies CheckFieldsInput onto Context.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.CheckFields
{
    public class CheckFieldsWindowModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(CheckFieldsWindow), typeof(CheckFieldsWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<CheckFieldsInput, Context>();
            });

            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // Each time IMapper is resolved, this calls CreateMapper on the one configuration
            // built above.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
