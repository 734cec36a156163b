/*
 * Prism module for the message box: it links the window's view name to its view model and
 * registers the context and a mapper from input to context.
 */
using AutoMapper;
using Prism.Modularity;
using System.Windows;
using Prism.Ioc;


namespace ElriZa.Robin.Common.CustomMessageBox
{
    class CustomMessageBoxModule : PrismCommon.BaseModule, IModule
    {
        public CustomMessageBoxModule()
        {
        }

        public void OnInitialized(Prism.Ioc.IContainerProvider containerProvider)
        {
            Prism.Mvvm.ViewModelLocationProvider.Register("CustomMessageBoxWindow", typeof(CustomMessageBoxWindowViewModel));
        }

        public void RegisterTypes(Prism.Ioc.IContainerRegistry containerRegistry)
        {
            MapperConfiguration automapperConfig = new MapperConfiguration(delegate (IMapperConfigurationExpression mapperConfig)
            {
                mapperConfig.CreateMap<CustomMessageBoxInput, CustomMessageBoxContext>();
            });
            // The window fills the context it resolves before the view model reads its own, so
            // both must get the same instance.
            containerRegistry.Register<ICustomMessageBoxContext, CustomMessageBoxContext>().RegisterSingleton<CustomMessageBoxContext>();
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
