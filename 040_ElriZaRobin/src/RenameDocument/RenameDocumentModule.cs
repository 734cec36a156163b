/*
 * Prism module for the rename dialog. When initialised, it links the view name to its view model.
 * It registers an AutoMapper setup that copies RenameDocumentInput into Context and registers
 * Context for IContext. The window fills the IContext it resolves, and the view model reads the
 * IContext it is given, so both must end up with the same instance.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.RenameDocument
{
    internal class RenameDocumentModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            // Binds the view name RenameDocumentWindow to its view model type, so the view model
            // locator builds this view model for that view.
            ViewModelLocationProvider.Register("RenameDocumentWindow", typeof(RenameDocumentWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // The map copies properties with matching names, such as DocumentName and
                // Description.
                mapperConfig.CreateMap<RenameDocumentInput, Context>();
            });

            containerRegistry.Register<IContext, Context>()
                .RegisterSingleton<Context>();

            // Each resolution builds a mapper from the single configuration captured above.
            containerRegistry.Register<IMapper>(() =>
            {
                return automapperConfig.CreateMapper();
            });
        }
    }
}
