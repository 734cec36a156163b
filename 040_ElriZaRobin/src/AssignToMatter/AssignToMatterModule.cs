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

    /// <summary>
    /// Wires the window's regions and pins each view to its view model explicitly, instead of
    /// relying on naming conventions.
    /// </summary>
    public class AssignToMatterModule : PrismCommon.BaseModule, IModule
    {
        /// <summary>
        /// These names must match the region names declared in the window markup, or views will not
        /// appear.
        /// </summary>
        public const string SearchMatterRegion = "SearchMatterRegion";
        public const string MatterListRegion = "MatterListRegion";
        public const string FooterRegion = "FooterRegion";
        public const string AttachmentOptionsRegion = "AttachmentOptionsRegion";
        public void OnInitialized(IContainerProvider containerProvider)
        {
            IRegionManager regionManager = containerProvider.Resolve<IRegionManager>();
            // Only footer and attachment options are auto-populated here; the search and matter
            // list views get their view models through the registrations below.
            regionManager.RegisterViewWithRegion(FooterRegion, typeof(FooterView));
            regionManager.RegisterViewWithRegion(AttachmentOptionsRegion, typeof(AttachmentOptionsView));
            // Keys are full type names, so renaming or moving a view class needs the same change
            // here.
            ViewModelLocationProvider.Register(typeof(SearchMatterView).ToString(), typeof(SearchMatterViewModel));
            ViewModelLocationProvider.Register(typeof(MatterListView).ToString(), typeof(MatterListViewModel));
            ViewModelLocationProvider.Register(typeof(AttachmentOptionsView).ToString(), typeof(AttachmentOptionsViewModel));
            ViewModelLocationProvider.Register(typeof(FooterView).ToString(), typeof(FooterViewModel));
            ViewModelLocationProvider.Register(typeof(AssignToMatterWindow).ToString(), typeof(AssignToMatterWindowViewModel));
        }
        
    }
}
