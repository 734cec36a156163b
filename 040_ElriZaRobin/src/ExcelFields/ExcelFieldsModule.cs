/*
 * Registers the fields control's services with Prism: an AutoMapper mapper that copies the
 * control's input onto the context, IContext mapped to Context, and Context as a singleton. On
 * initialization it links the control to its view model by name.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.ExcelFields
{
    public class ExcelFieldsModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            //used for mapping view with view model
            ViewModelLocationProvider.Register(nameof(ExcelFieldsUserControl), typeof(ExcelFieldsUserControlViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {

            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // Input and IContext share property names, so the default name-based mapping
                // copies CurrentDocument, ContentDevelopmentEnabled and Mode.
                mapperConfig.CreateMap<ExcelFieldsUserControlInput, IContext>();
            });
            // Each resolve of IMapper builds a new mapper from the one shared configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());

            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
        }
    }
}
