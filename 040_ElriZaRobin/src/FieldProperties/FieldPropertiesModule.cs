/*
 * Registers the context, a mapper that copies FieldPropertiesInput onto Context by matching
 * property names, and the view model that the window named FieldPropertiesWindow uses.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.FieldProperties
{
    public class FieldPropertiesModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(FieldPropertiesWindow), typeof(FieldPropertiesWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<FieldPropertiesInput, Context>();
            });

            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // Each resolve builds a new mapper from the one configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
