/*
 * View model for the matter search bar. It holds the active matter filter, the search term and the
 * include-archived flag, and broadcasts changes to them through the event aggregator so other
 * views can react. The starting filter comes from the context and falls back to the
 * current-matters filter. The suggested-matters filter is kept only when the context carries a
 * suggested search. Filters are identified by their localised display text, and all visible labels
 * are loaded from localised resources when the view model is built.
 */
namespace ElriZa.Robin.AssignToMatter.SearchMatter
{
    using ElriZa.Robin.Common.Localisation;
    using Prism.Commands;
    using Prism.Events;
    using Prism.Mvvm;
    using System.Windows;

    public class SearchMatterViewModel : BindableBase
    {
        #region Constants

        /// <summary>
        /// Despite the constant-style names, these hold localised text read in the constructor.
        /// Filter values are compared against them, so a filter is identified by its display text
        /// in the current language.
        /// </summary>
        private string SUGGESTED_MATTER_TEXT;

        private string CURRENT_MATTERS_TEXT;

        #endregion

        #region fields

        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;
        private bool _hasSuggestedMatter;
        private string _searchMatterCheckBoxLabel;
        private string _searchTextBoxTagLabel;
        private string _allMattersLabel;
        private string _currentMattersLabel;
        private string _myCurrentMattersLabel;
        private string _allMyCurrentMattersLabel;
        private string _currentMattersResponsibleLabel;
        private string _currentMattersActingLabel;
        private string _currentMattersAssistingLabel;
        private string _currentMattersCreditLabel;
        private string _suggestedMattersLabel;

        #endregion

        #region Commands

        public DelegateCommand<string> MatterFilterChangedCommand { get; private set; }

        public DelegateCommand ModelInitializeCommand { get; private set; }
        public DelegateCommand IncludeArchivedCommand { get; private set; }

        #endregion

        public bool HasSuggestedMatter
        {
            get { return _hasSuggestedMatter; }
            set { SetProperty(ref _hasSuggestedMatter, value); }
        }

        public string SearchMatterCheckBoxLabel
        {
            get { return _searchMatterCheckBoxLabel; }
            set { SetProperty(ref _searchMatterCheckBoxLabel, value); }
        }

        public string SearchTextBoxTagLabel 
        {
            get { return _searchTextBoxTagLabel; }
            set { SetProperty(ref _searchTextBoxTagLabel, value); }
        }

        public string AllMattersLabel 
        {
            get { return _allMattersLabel; }
            set { SetProperty(ref _allMattersLabel, value); }
        }

        public string CurrentMattersLabel
        {
            get { return _currentMattersLabel; }
            set { SetProperty(ref _currentMattersLabel, value); }
        }

        public string MyCurrentMattersLabel
        {
            get { return _myCurrentMattersLabel; }
            set { SetProperty(ref _myCurrentMattersLabel, value); }
        }

        public string AllMyCurrentMattersLabel
        {
            get { return _allMyCurrentMattersLabel; }
            set { SetProperty(ref _allMyCurrentMattersLabel, value); }
        }

        public string CurrentMattersResponsibleLabel
        {
            get { return _currentMattersResponsibleLabel; }
            set { SetProperty(ref _currentMattersResponsibleLabel, value); }
        }

        public string CurrentMattersActingLabel
        {
            get { return _currentMattersActingLabel; }
            set { SetProperty(ref _currentMattersActingLabel, value); }
        }

        public string CurrentMattersAssistingLabel
        {
            get { return _currentMattersAssistingLabel; }
            set { SetProperty(ref _currentMattersAssistingLabel, value); }
        }

        public string CurrentMattersCreditLabel
        {
            get { return _currentMattersCreditLabel; }
            set { SetProperty(ref _currentMattersCreditLabel, value); }
        }

        public string SuggestedMattersLabel
        {
            get { return _suggestedMattersLabel; }
            set { SetProperty(ref _suggestedMattersLabel, value); }
        }

        public SearchMatterViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;
            Mode = _context.Mode;
            SUGGESTED_MATTER_TEXT = LocalisationUtils.GetResource("searchMatter_ContextMenu_SuggestedMatters_Label");
            CURRENT_MATTERS_TEXT = LocalisationUtils.GetResource("searchMatter_ContextMenu_CurrentMatters_Label");

            // True when the context carries a non-blank suggested search, which is what allows the
            // suggested-matters filter.
            HasSuggestedMatter = string.IsNullOrWhiteSpace(_context.SuggestedMatterSearch) ? false : true;

            // An empty saved filter becomes current matters, and so does a saved suggested-matters
            // filter when there is no suggested search; any other saved filter is kept. For
            // example, a saved suggested-matters text with SuggestedMatterSearch null gives the
            // current-matters text.
            if (string.IsNullOrEmpty(_context.SelectedMatterFilter))
            {
                SelectedMatterFilter = CURRENT_MATTERS_TEXT;
            }
            else
            {
                SelectedMatterFilter = (!HasSuggestedMatter && _context.SelectedMatterFilter == SUGGESTED_MATTER_TEXT) ? CURRENT_MATTERS_TEXT : _context.SelectedMatterFilter;
            }

            MatterFilterChangedCommand = new DelegateCommand<string>(MattersFilterSelectionChanged);
            ModelInitializeCommand = new DelegateCommand(InitializeModel);
            IncludeArchivedCommand = new DelegateCommand(IncludeArchivedChange);
            // The ToggleMatterFilter event goes through the same handler as the filter command, so
            // both set the filter and publish it.
            _eventAggregator.GetEvent<ToggleMatterFilter>().Subscribe(this.MattersFilterSelectionChanged);
            // SearchTerm is still null at this point, so this hides the archived option and sets
            // IncludeArchived to false.
            InitIncludeArchivedVisiblity();
            SetLocalisationResources();
        }

        /// <summary>
        /// init visiblity &amp; state
        /// </summary>

        private void InitIncludeArchivedVisiblity()
        {
            // The archived option appears only for a non-blank search term in Outlook mode;
            // otherwise it is hidden and IncludeArchived is reset to false. That reset goes
            // through the property setter and publishes no MatterIncludeArchivedChangedEvent.
            if (!string.IsNullOrWhiteSpace(SearchTerm) && _context.Mode == SourceApp.Outlook)
            {
                ArchivedFilterVisiblity = Visibility.Visible;
            }
            else
            {
                IncludeArchived = false;
                ArchivedFilterVisiblity = Visibility.Collapsed;
            }
        }

        private string selectedMatterFilter;
        public string SelectedMatterFilter
        {
            get { return selectedMatterFilter; }
            set { SetProperty(ref selectedMatterFilter, value); }
        }

        private SourceApp mode;
        public SourceApp Mode
        {
            get { return mode; }
            set { SetProperty(ref mode, value); }
        }

        private string searchTerm;
        public string SearchTerm
        {
            get { return searchTerm; }
            set
            {
                SetProperty(ref searchTerm, value);
                // Typing a term while the suggested filter is active switches to current matters
                // and publishes the filter change before the search change. The search event is
                // published on every set, even when the value is unchanged.
                if (!string.IsNullOrWhiteSpace(searchTerm) && SelectedMatterFilter == SUGGESTED_MATTER_TEXT)
                {
                    SelectedMatterFilter = CURRENT_MATTERS_TEXT;
                    _eventAggregator.GetEvent<MatterFilterChangedEvent>().Publish(SelectedMatterFilter);
                }
                InitIncludeArchivedVisiblity();
                _eventAggregator.GetEvent<MatterSearchChangedEvent>().Publish(searchTerm);
            }
        }

        private bool includeArchived;
        /// <summary>
        /// The setter only notifies the view; the value reaches other views only when
        /// IncludeArchivedCommand publishes it.
        /// </summary>
        public bool IncludeArchived
        {
            get { return includeArchived; }
            set { SetProperty(ref includeArchived, value); }
        }

        private Visibility archivedFilterVisiblity = Visibility.Collapsed;
        public Visibility ArchivedFilterVisiblity
        {
            get { return archivedFilterVisiblity; }
            set { SetProperty(ref archivedFilterVisiblity, value); }
        }

        /// <summary>
        /// Handle Event Aggregator change for Matter Filter
        /// </summary>
        /// <param name="selectedFilter">The string represents selected filter</param>
        private void MattersFilterSelectionChanged(string selectedFilter)
        {
            // The filter is published even when it equals the current one, so listeners receive a
            // repeated selection as well.
            SelectedMatterFilter = selectedFilter;
            _eventAggregator.GetEvent<MatterFilterChangedEvent>().Publish(selectedFilter);
        }
        /// <summary>
        /// Hnadle initialize model
        /// </summary>
        private void InitializeModel()
        {
            // When a suggested search exists, running this command switches to the suggested
            // filter, replacing the starting filter chosen in the constructor.
            if (HasSuggestedMatter)
            {
                MattersFilterSelectionChanged(SUGGESTED_MATTER_TEXT);
            }
        }

        private void IncludeArchivedChange()
        {
            _eventAggregator.GetEvent<MatterIncludeArchivedChangedEvent>().Publish(IncludeArchived);
        }

        /// <summary>
        /// Sets all visible strings in the SearchMatter view model using LocalisationUtils to be displayed depending on language selected.
        /// </summary>
        private void SetLocalisationResources()
        {
            SearchMatterCheckBoxLabel = LocalisationUtils.GetResource("assignToMatterWindow_SearchMatterCheckBox_Label");
            SearchTextBoxTagLabel = LocalisationUtils.GetResource("assignToMatterWindow_SearchTextBoxTag_Label");
            AllMattersLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_AllMatters_Label");
            // This label and SuggestedMattersLabel use the same resource keys as the filter texts
            // read in the constructor, so a menu item's label equals the value the filter is
            // compared against.
            CurrentMattersLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_CurrentMatters_Label");
            MyCurrentMattersLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_MyCurrentMatters_Label");
            AllMyCurrentMattersLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_AllMyCurrentMatters_Label");
            CurrentMattersResponsibleLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_CurrentMattersResponsible_Label");
            CurrentMattersActingLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_CurrentMattersActing_Label");
            CurrentMattersAssistingLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_CurrentMattersAssisting_Label");
            CurrentMattersCreditLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_CurrentMattersCredit_Label");
            SuggestedMattersLabel = LocalisationUtils.GetResource("searchMatter_ContextMenu_SuggestedMatters_Label");
        }
    }
}
