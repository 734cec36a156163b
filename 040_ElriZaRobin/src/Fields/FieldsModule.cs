/*
 * Registers the fields module's view model, its AutoMapper setup and the shared context type with
 * the Prism container. FieldsUserControl loads this module before it resolves any of these.
 */
using AutoMapper;
using ElriZa.Robin.ExcelFields;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
namespace ElriZa.Robin.Fields
{
    public class FieldsModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            // Binds the ExcelFieldsUserControl view name to its view model for Prism's view-model
            // locator.
            ViewModelLocationProvider.Register("ExcelFieldsUserControl", typeof(ExcelFieldsUserControlViewModel));
        }
        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // AutoMapper matches properties by name, so the input's values land on the
                // same-named IContext members.
                mapperConfig.CreateMap<FieldsUserControlInput, IContext>();
            });
            // Each resolution builds a fresh mapper from the one configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            // Context is also registered as a singleton.
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
        }
    }
}
