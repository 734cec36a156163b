/*
 * A Prism module that wires the clause library into the shell. Prism calls RegisterTypes before
 * OnInitialized, so the services are registered first. OnInitialized then attaches the breadcrumb
 * and preview views to their named regions. It also tells the view-model locator which view model
 * to create for each view.
 */
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Robin.ClauseLibrary.Services;
using ElriZa.Robin.Facade;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Regions;

namespace ElriZa.Robin.ClauseLibrary
{
    public class ClauseLibraryModule : BaseModule, IModule
    {
        /// <summary>
        /// Each region name is the constant's own name, through nameof, so XAML and code must use
        /// the same strings.
        /// </summary>
        public const string BreadsCrumbRegion = nameof(BreadsCrumbRegion);
        public const string PreviewRegion = nameof(PreviewRegion);

        public void OnInitialized(IContainerProvider containerProvider)
        {
            
            var regionManager = containerProvider.Resolve<IRegionManager>();
            regionManager.RegisterViewWithRegion(BreadsCrumbRegion, typeof(BreadCrumbsView));
            regionManager.RegisterViewWithRegion(PreviewRegion, typeof(PreviewClauseView));

            // The keys are the views' full type names, which is what the locator looks up for a
            // view type. InsertClauseView gets a view model here but is not placed in any region.
            ViewModelLocationProvider.Register(typeof(InsertClauseView).ToString(), typeof(InsertClauseViewModel));
            ViewModelLocationProvider.Register(typeof(BreadCrumbsView).ToString(), typeof(BreadCrumbsViewModel));
            ViewModelLocationProvider.Register(typeof(PreviewClauseView).ToString(), typeof(PreviewClauseViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            #region register services
            // The first four services are each registered both as an interface-to-implementation
            // mapping and as a singleton of the concrete type. The last three are registered as
            // singletons directly against their interfaces.
            containerRegistry.Register<IDocumentContextService, DocumentContextService>();
            containerRegistry.RegisterSingleton<DocumentContextService>();

            containerRegistry.Register<IClauseFolderService, ClauseFolderService>();
            containerRegistry.RegisterSingleton<ClauseFolderService>();

            containerRegistry.Register<IClauseLibraryService, ClauseLibraryService>();
            containerRegistry.RegisterSingleton<ClauseLibraryService>();
            containerRegistry.Register<IUIApplicationFacadeService, UIApplicationFacadeService>();
            containerRegistry.RegisterSingleton<UIApplicationFacadeService>();
            containerRegistry.RegisterSingleton<ILeapPathService, LeapPathService>();
            containerRegistry.RegisterSingleton<ICustomXmlService, CustomXmlService>();
            containerRegistry.RegisterSingleton<IFieldHighlightService, FieldHighlightService>();
            #endregion
        }
    }
}
