/*
 * Prism module for the calculations views. It pairs each view name with its view model and
 * registers the mapper and shared services. The singleton IContext is filled by
 * CalculationsUserControl and read by other services.
 */
using AutoMapper;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Mapping;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.Calculations
{
    public class CalculationsModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            // The names must match the view type names for Prism's view model locator to pair
            // them.
            ViewModelLocationProvider.Register("CalculationsUserControl", typeof(CalculationsUserControlViewModel));
            ViewModelLocationProvider.Register("AddEditCalculationWindow", typeof(AddEditCalculationWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // Built once. Each IMapper resolution creates a new mapper from this same
            // configuration.
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // Lets the control copy its input onto the shared context, which can then be
                // mapped on to MappingInput.
                mapperConfig.CreateMap<CalculationsUserControlInput, IContext>();
                mapperConfig.CreateMap<IContext, MappingInput>();
            });
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
           
            // Singletons, so every consumer in this container gets the same context that the user
            // control fills.
            containerRegistry.RegisterSingleton<IContext, Context>();
            containerRegistry.RegisterSingleton<MappingInput, MappingInput>();
            containerRegistry.RegisterSingleton<IUIApplicationFacadeService, UIApplicationFacadeService>();
        }        
    }
}
