/*
 * Registers the assign-to-matter window's services, dialogs and object mapping with the Prism
 * container, then connects its views to regions and to their view models. RegisterTypes runs first
 * in the Prism module lifecycle. It sets up the shared context, the folder service, the folder
 * selection dialog and an AutoMapper configuration that copies AssignToMatterInput into IContext.
 * OnInitialized then attaches the footer and attachment options views to their named regions, and
 * maps each view type to the view model that Prism's view model locator should create for it.
 */
namespace ElriZa.Robin.AssignToMatter
{
    using AutoMapper;
    using Prism.Ioc;
    using Prism.Modularity;
    using Prism.Mvvm;
    using Prism.Regions;
    using Services.Contracts;
    using ElriZa.Robin.AssignToMatter.AttachmentOptions;
    using ElriZa.Robin.AssignToMatter.Footer;
    using ElriZa.Robin.AssignToMatter.MatterList;
    using ElriZa.Robin.AssignToMatter.SearchMatter;
    using ElriZa.Robin.AssignToMatter.FolderSelection;
    using Prism.Services.Dialogs;

    public class AssignToMatterModule : PrismCommon.BaseModule, IModule
    {
        /// <summary>
        /// Region names; a view is placed by matching one of these strings, so each must equal the
        /// name its region is declared with.
        /// </summary>
        public const string SearchMatterRegion = "SearchMatterRegion";
        public const string MatterListRegion = "MatterListRegion";
        public const string FooterRegion = "FooterRegion";
        public const string AttachmentOptionsRegion = "AttachmentOptionsRegion";
        public void OnInitialized(IContainerProvider containerProvider)
        {
            IRegionManager regionManager = containerProvider.Resolve<IRegionManager>();
            regionManager.RegisterViewWithRegion(FooterRegion, typeof(FooterView));
            regionManager.RegisterViewWithRegion(AttachmentOptionsRegion, typeof(AttachmentOptionsView));
            // The locator key is the view's full type name, so each view gets the listed view
            // model when it is auto-wired.
            ViewModelLocationProvider.Register(typeof(SearchMatterView).ToString(), typeof(SearchMatterViewModel));
            ViewModelLocationProvider.Register(typeof(MatterListView).ToString(), typeof(MatterListViewModel));
            ViewModelLocationProvider.Register(typeof(AttachmentOptionsView).ToString(), typeof(AttachmentOptionsViewModel));
            ViewModelLocationProvider.Register(typeof(FooterView).ToString(), typeof(FooterViewModel));
            ViewModelLocationProvider.Register(typeof(AssignToMatterWindow).ToString(), typeof(AssignToMatterWindowViewModel));
        }

        public void RegisterTypes(IContainerRegistry containerRegistry)
        {
            // One context for the window and all its views, filled from the input by the mapper.
            containerRegistry.Register<IContext, Context>().RegisterSingleton<Context>();
            containerRegistry.Register<IFolderService, FolderService>();
            containerRegistry.RegisterDialog<FolderSelectionDialog, FolderSelectionDialogViewModel>(nameof(FolderSelectionDialog));
            containerRegistry.RegisterDialogWindow<FolderSelectionWindow>();
            var automapperConfig = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.CreateMap<AssignToMatterInput, IContext>();
                // Any Icon-to-Bitmap mapping builds the Bitmap from the icon's native handle with
                // FromHicon.
                mapperConfig.CreateMap<System.Drawing.Icon, System.Drawing.Bitmap>().ConvertUsing(icon => System.Drawing.Bitmap.FromHicon(icon.Handle));
            });
            // The configuration is built once here, and each resolution of IMapper calls
            // CreateMapper on it.
            containerRegistry.Register<IMapper>(() => automapperConfig.CreateMapper());
        }
        
    }
}
