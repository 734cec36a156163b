/*
 * Prism module for the overwrite-or-duplicate dialog. It ties the window to its view model and
 * builds an AutoMapper map that copies matching OverwriteOrDuplicateInput properties onto Context.
 * It also registers the context and the custom XML service.
 */
using AutoMapper;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using ElriZa.Content;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public class OverwriteOrDuplicateModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(OverwriteOrDuplicateWindow), typeof(OverwriteOrDuplicateWindowViewModel));
        }
        
        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<OverwriteOrDuplicateInput, Context>();
            });

            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());

            // The window fills the IContext it resolves and the view model reads the IContext it
            // is given, so both must be one instance.
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();

            containerRegistry.RegisterSingleton<ICustomXmlService, CustomXmlService>();
        }
    }
}
