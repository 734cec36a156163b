/*
 * Supplies the insert-fields pane with tab visibilities and tooltip texts. All of these values are
 * fixed once in the constructor from the injected context, a feature list resolved through the
 * service locator, and localisation lookups. The setters go through SetProperty, so bindings are
 * notified of changes. Collapsed tabs take no layout space.
 */
using System.Windows;
using ElriZa.Services.DI;
using Prism.Mvvm;
using Prism.Services.Dialogs;
using AutoMapper;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts;

namespace ElriZa.Robin.InsertFieldsPane
{
    /// <summary>
    /// ViewModel for insert field pane user control
    /// </summary>
    public class InsertFieldsPaneUserControlViewModel : BindableBase
    {
        /// <summary>
        /// Source of the content-development and auto-time-activity flags read in Init.
        /// </summary>
        private readonly IContext _context;

        #region Feature list
        /// <summary>
        /// Resolved through ServiceLocator, not injected; supplies per-feature switches that can
        /// show a tab without content development.
        /// </summary>
        private readonly IFeatureListService _featureListService;
        #endregion Feature list
        /// <summary>
        /// Visibility of tabs shown only in content-development mode.
        /// </summary>
        private Visibility _contentDevTabsVisibility;
        private Visibility _conditionalFieldsTabVisibility;
        private Visibility _bookmarkFieldsTabVisibility;
        private Visibility _autoTimeActivityPropertiesTabVisibility;

        #region Localisation

        private string _searchFieldsResource;
        private string _fieldsResource;
        private string _questionsResource;
        private string _calculationsResource;
        private string _conditionalFieldsResource;
        private string _repeatingSectionsResource;
        private string _bookmarkFieldsResource;
        private string _templateDataResource;
        private string _activityPropertiesResource;

        #endregion

        /// <summary>
        /// Init runs here, so every visibility and tooltip is set before the view binds.
        /// </summary>
        public InsertFieldsPaneUserControlViewModel(IContext context, IMapper mapper, IDialogService dialogService)
        {
            _context = context;
            _featureListService = ServiceLocator.Resolve<IFeatureListService>();
            Init();
        }

        public Visibility ContentDevTabsVisibility
        {
            get { return _contentDevTabsVisibility; }
            set
            {
                SetProperty(ref _contentDevTabsVisibility, value);
            }
        }

        public Visibility ConditionalFieldsTabVisibility
        {
            get { return _conditionalFieldsTabVisibility; }
            set
            {
                SetProperty(ref _conditionalFieldsTabVisibility, value);
            }
        }

        public Visibility BookmarkFieldsTabVisibility
        {
            get { return _bookmarkFieldsTabVisibility; }
            set
            {
                SetProperty(ref _bookmarkFieldsTabVisibility, value);
            }
        }

        public Visibility AutoTimeActivityPropertiesTabVisibility
        {
            get { return _autoTimeActivityPropertiesTabVisibility; }
            set { SetProperty(ref _autoTimeActivityPropertiesTabVisibility, value); }
        }

        #region BrandIconSource
        public System.Drawing.Bitmap BrandIconSource { get; protected set; }
        #endregion

        #region Localisation
        public string SearchFieldsResource
        {
            get => _searchFieldsResource;
            set => SetProperty(ref _searchFieldsResource, value);
        }
        public string FieldsResource
        {
            get { return _fieldsResource; }
            set { SetProperty(ref _fieldsResource, value); }
        }

        public string QuestionsResource
        {
            get { return _questionsResource; }
            set { SetProperty(ref _questionsResource, value); }
        }

        public string CalculationsResource
        {
            get { return _calculationsResource; }
            set { SetProperty(ref _calculationsResource, value); }
        }

        public string ConditionalFieldsResource
        {
            get { return _conditionalFieldsResource; }
            set { SetProperty(ref _conditionalFieldsResource, value); }
        }

        public string RepeatingSectionsResource
        {
            get { return _repeatingSectionsResource; }
            set { SetProperty(ref _repeatingSectionsResource, value); }
        }

        public string BookmarkFieldsResource
        {
            get { return _bookmarkFieldsResource; }
            set { SetProperty(ref _bookmarkFieldsResource, value); }
        }

        public string TemplateDataResource
        {
            get { return _templateDataResource; }
            set { SetProperty(ref _templateDataResource, value); }
        }

        public string ActivityPropertiesResource
        {
            get { return _activityPropertiesResource; }
            set { SetProperty(ref _activityPropertiesResource, value); }
        }
        #endregion

        private void Init()
        {
            // Shown when either content development or this tab's own feature switch is on. For
            // example, with development off and ShowConditionalFieldsEnabled on, the tab is
            // visible.
            this.ConditionalFieldsTabVisibility = (_context.ContentDevelopmentEnabled || _featureListService.ShowConditionalFieldsEnabled) ? Visibility.Visible : Visibility.Collapsed;
            this.BookmarkFieldsTabVisibility = (_context.ContentDevelopmentEnabled || _featureListService.ShowBookmarkFieldsEnabled) ? Visibility.Visible : Visibility.Collapsed;
            // Unlike the two tabs above, no feature switch can show these tabs.
            this.ContentDevTabsVisibility = (_context.ContentDevelopmentEnabled) ? Visibility.Visible : Visibility.Collapsed;
            // Depends only on the context flag, not on content development.
            this.AutoTimeActivityPropertiesTabVisibility = _context.AutoTimeActivityEnabled ? Visibility.Visible : Visibility.Collapsed;
            SetLocalisationResources();
        }

        /// <summary>
        /// Tooltips are looked up once, at construction; nothing here reloads them afterwards.
        /// </summary>
        private void SetLocalisationResources()
        {
            SearchFieldsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_SearchFields_Tooltip");
            FieldsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_Fields_Tooltip");
            QuestionsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_Questions_Tooltip");
            CalculationsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_Calculations_Tooltip");
            ConditionalFieldsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_ConditionalFields_Tooltip");
            RepeatingSectionsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_RepeatingSections_Tooltip");
            BookmarkFieldsResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_BookmarkFields_Tooltip");
            TemplateDataResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_TemplateData_Tooltip");
            ActivityPropertiesResource = LocalisationUtils.GetResource("insertFieldsPaneUserControl_ActivityProperties_Tooltip");
        }
    }
}
