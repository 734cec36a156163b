/*
 * Registers the modify-precedent context as a singleton, along with an AutoMapper mapper that
 * copies ModifyPrecedentInput onto Context. It then binds the ModifyPrecedentWindow view name to
 * its view model.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.ModifyPrecedent
{
    public class ModifyPrecedentModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register("ModifyPrecedentWindow", typeof(ModifyPrecedentWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {

            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<ModifyPrecedentInput, Context>();
            });
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            // A new mapper is built from this one configuration on each resolve.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
