/*
 * Sets up the format window's Prism module. It registers an AutoMapper configuration that copies
 * FormatFieldsInput into Context, the context types, the format view for its region, and the
 * view-model pairings.
 */
using AutoMapper;
using ElriZa.Robin.FormatFields.FieldFormat;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.FormatFields
{
    public class FormatFieldsModule : BaseModule, IModule
    {
        public const string FieldFormatRegion = nameof(FieldFormatRegion);

        public void OnInitialized(IContainerProvider containerProvider)
        {
            var regionManager = containerProvider.Resolve<IRegionManager>();
            // Registering FieldsFormatView with FieldFormatRegion means any host declaring that
            // region gets the view created for it.
            regionManager.RegisterViewWithRegion(FieldFormatRegion, typeof(FieldsFormatView));

            // Pairing by view type name lets Prism's view-model locator attach each view model to
            // its view.
            ViewModelLocationProvider.Register(nameof(FormatFieldsWindow), typeof(FormatFieldsWindowViewModel));
            ViewModelLocationProvider.Register(nameof(FieldsFormatView), typeof(FieldsFormatViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<FormatFieldsInput, Context>();
            });

            // Each resolution of IMapper builds a fresh mapper from the one shared configuration.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());

            var context = containerRegistry.Register<IContext, Context>();

            containerRegistry.RegisterSingleton<Context>();
        }
    }
}
