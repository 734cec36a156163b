/*
 * Prism module for the consent window: on initialization it links the window type to its view
 * model, and during type registration it builds one AutoMapper configuration and registers a
 * mapper factory plus a single shared Context.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;


namespace ElriZa.Robin.Consent
{
    public class UserConsentModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(
                typeof(UserConsentWindow).ToString(),
                typeof(UserConsentWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // Member names match between input and context; the input's icon becomes the
            // context's bitmap.
            MapperConfiguration automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<UserConsentInput, Context>();
                mapperConfig.CreateMap<System.Drawing.Icon, System.Drawing.Bitmap>().ConvertUsing(icon => System.Drawing.Bitmap.FromHicon(icon.Handle));
            });

            // IMapper is registered without a singleton, so each resolution calls CreateMapper
            // again, but all of them share the one configuration built above.
            containerRegistry.Register<IMapper>((() => automapperConfig.CreateMapper()));
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
        }
    }
}
