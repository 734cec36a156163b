/*
 * Configures the conditional fields module's Prism container: view models are bound to views by
 * name, and AutoMapper maps pane input onto the shared context and the context onto MappingInput.
 */
using AutoMapper;

using ElriZa.Robin.Common;
using ElriZa.Robin.Mapping;
using ElriZa.Robin.PrismCommon;

using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

using MappingInput = ElriZa.Robin.Mapping.MappingInput;

namespace ElriZa.Robin.ConditionalFields
{
    public class ConditionalFieldsModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            // Lets Prism's view model locator find each view's view model by the view's name.
            ViewModelLocationProvider.Register(nameof(ConditionalFieldsUserControl), typeof(ConditionalFieldsUserControlViewModel));
            ViewModelLocationProvider.Register(nameof(ConditionalFieldListUserControl), typeof(ConditionalFieldListUserControlViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ConditionalFieldsPaneInput, IContext>();
                mapperConfig.CreateMap<IContext, MappingInput>();
            });

            // Each resolve builds a new mapper from the one configuration, while IContext and
            // MappingInput are singletons, so every view model in the module sees the same
            // document.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            containerRegistry.RegisterSingleton<IContext, Context>();
            containerRegistry.RegisterSingleton<MappingInput>();
            containerRegistry.RegisterSingleton<Facade.IUIApplicationFacadeService, Facade.UIApplicationFacadeService>();
            containerRegistry.RegisterSingleton<Content.Interop.IConditionalFieldContentControlService, Content.Interop.ConditionalFieldContentControlService>();
        }
    }
}
