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
            // Member names match between input and context, so the default map copies every
            // property with no extra configuration.
            MapperConfiguration automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<UserConsentInput, Context>();
            });

            // Each IMapper resolve builds a new mapper from the one shared configuration.
            containerRegistry.Register<IMapper>((() => automapperConfig.CreateMapper()));
            // Singleton registration makes the context filled by the window the same instance the
            // view model later receives.
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
        }
    }
}
