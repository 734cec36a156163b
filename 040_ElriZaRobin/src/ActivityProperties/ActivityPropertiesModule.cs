/*
 * Module that ties the activity properties window to its view model. It also registers a mapper
 * that copies ActivityPropertiesInput onto Context, and a Context registration behind IContext.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.ActivityProperties
{
    public class ActivityPropertiesModule: BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(ActivityPropertiesWindow), typeof(ActivityPropertiesWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ActivityPropertiesInput, Context>();
            }
           );


            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
            // The window maps the input onto the IContext it resolves, and the view model reads
            // IContext, so both must get the same Context instance for the values to arrive.
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
        }
    }
}
