/*
 * Prism module for the content control search view. It pairs the user control with its view model
 * for the view model locator, and registers a mapper that copies the control's input onto the
 * shared context.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.ContentControlSearch
{
    public class ContentControlSearchModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register($"{typeof(ContentControlSearchUserControl)}", typeof(ContentControlSearchUserControlViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ContentControlSearchUserControlInput, IContext>();
            });
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            // A singleton, so the context the user control fills is the one later resolutions
            // return.
            containerRegistry.RegisterSingleton<IContext, Context>();
        }
    }
}
