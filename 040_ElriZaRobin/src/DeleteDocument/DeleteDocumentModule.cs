/*
 * Prism module for the delete dialog: ties the window to its view model and registers the context
 * and an AutoMapper mapper that copies the window's input onto that context.
 */
using System.Windows.Controls;
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;

namespace ElriZa.Robin.DeleteDocument
{
    public class DeleteDocumentModule : BaseModule, IModule
    {
        public void OnInitialized(IContainerProvider containerProvider)
        {
            ViewModelLocationProvider.Register(nameof(DeleteDocumentWindow), typeof(DeleteDocumentWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                // Copies properties with matching names from the caller's input onto the context
                // the view model reads.
                mapperConfig.CreateMap<DeleteDocumentInput, Context>();
            });

            containerRegistry
                .Register<IContext, Context>()
                .RegisterSingleton<Context>();

            // The factory builds a new mapper from the one shared configuration on each resolve.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
    }
}
