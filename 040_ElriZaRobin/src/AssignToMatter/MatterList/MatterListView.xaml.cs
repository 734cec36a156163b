/*
 * Shows a filterable, sortable list of matters for the current staff member and passes the user's
 * choices to the rest of the window through the shared context and Prism events. When the view
 * loads, it asks the view model to fetch matters from the matter list service. The result is kept
 * whole in fullMatterList, then narrowed by the selected filter and search term and sorted by
 * reflection before it is exposed as FilteredMatterList. The filter, search and archive-inclusion
 * events each store their value and start a new fetch. Selection is written to the context, while
 * sort changes and the name display mode are published as events.
 */
using ElriZa.Robin.AssignToMatter.Behaviors;
using ElriZa.Robin.AssignToMatter.Commands;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.DI;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ElriZa.Robin.AssignToMatter.MatterList
{
    /// <summary>
    /// Interaction logic for MatterListView.xaml
    /// </summary>
    public partial class MatterListView : UserControl
     {
        public MatterListView() => InitializeComponent();
        /// <summary>
        /// Opens the image's own context menu on a left click, anchored to the image, so the
        /// options menu appears without a right click. Marking the event handled stops it from
        /// reaching the row or grid underneath.
        /// </summary>
        private void Image_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
            {
                Image moreOptionsImage = sender as Image;
                ContextMenu menu = moreOptionsImage.ContextMenu;
                menu.PlacementTarget = moreOptionsImage;
                menu.IsOpen = true;
                e.Handled = true;
            }
        }
        /// <summary>
        /// Loads the matter list only when the DataContext is the matching view model. InitData is
        /// called with its default, so archived matters are excluded on this load. WPF can raise
        /// Loaded more than once, and each time triggers a fetch.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (this.DataContext is MatterListViewModel dataContext)
                await dataContext.InitData();
        }
        /// <summary>
        /// Selects the first row and moves keyboard focus onward from that row's container. Nothing
        /// happens when the grid has no items.
        /// </summary>
        internal void FocusListViewAndSelectFirstItem()
        {
            if (matterListDataGrid.Items?.Count > 0)
            {
                matterListDataGrid.SelectedIndex = 0;
                ((DataGridRow)matterListDataGrid.ItemContainerGenerator.ContainerFromIndex(0)).MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }
    }

    /// <summary>
    /// View model for the matter grid. It keeps the fetched list separate from the displayed one,
    /// so filtering and re-sorting can be redone from fullMatterList without another service call,
    /// as the sort command does.
    /// </summary>
    public class MatterListViewModel : BindableBase
    {
        private readonly IMatterListService _matterListService;
        private readonly IMatterStateService _matterStateService;
        private readonly IContext _context;
        private readonly IEventAggregator _eventAggregator;
        /// <summary>
        /// Unfiltered result of the last service fetch. FilterAndSearchMatters and SplitAndSearch
        /// both read from it.
        /// </summary>
        private List<MatterInfo> fullMatterList;

        public DelegateCommand MatterSelectionChangedCommand { get; private set; }
        public DelegateCommand MatterDoubleClickCommand { get; private set; }
        private string _numberResource;
        private string _clientResource;
        private string _shortNameResource;
        private string _fullNameResource;
        private string _matterTypeResource;
        private string _otherResource;
        private string _responsibleResource;
        private string _statusResource;
        private List<MatterInfo> filteredMatterList;
        private ListSortDirection? _sortDirection;
        private string _sortMemberPath;
        private MatterSortInfo _matterSortInfo;
        private Visibility loadingDataVisibility = Visibility.Hidden;
        private bool _showShortName = true;
        private bool _showFullName;
        private MatterInfo _selectedMatter;
        private Visibility _stateColumnVisibility;
        private string _stateHeader;
        /// <summary>
        /// Latest values received from the search, filter and archive events. They persist between
        /// fetches, so each new fetch applies all three. SelectedFilter is stored lowercased.
        /// </summary>
        private string SearchTerm;
        private string SelectedFilter;
        private bool IncludeArchived;

        /// <summary>
        /// The event aggregator is assigned before any property setter runs, because the
        /// ShowShortName and ShowFullName setters can publish through it. Subscriptions use
        /// ThreadOption.UIThread, so handlers that change bound properties run on the dispatcher
        /// thread.
        /// </summary>
        public MatterListViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _context = context;
            _eventAggregator = eventAggregator;
            _eventAggregator.GetEvent<MatterFilterChangedEvent>().Subscribe(MatterFilterChanged, ThreadOption.UIThread);
            _eventAggregator.GetEvent<MatterSearchChangedEvent>().Subscribe(MatterSearchChanged, ThreadOption.UIThread);
            _eventAggregator.GetEvent<MatterIncludeArchivedChangedEvent>().Subscribe(MatterIncludeArchivedChanged, ThreadOption.UIThread);
            _matterListService = ServiceLocator.Resolve<IMatterListService>();
            _matterStateService = ServiceLocator.Resolve<IMatterStateService>();
            // When the context has no saved sort, the list sorts ascending by FirstDescription.
            // This gives SortDirection a value before the .Value reads in FilterAndSearchMatters
            // and the sort command.
            SortDirection = !_context.SortDirection.HasValue ? ListSortDirection.Ascending : _context.SortDirection;
            SortMemberPath = string.IsNullOrEmpty(_context.SortMemberPath) ? "FirstDescription" : _context.SortMemberPath;
            // The short name is shown unless the context explicitly says false. No event is
            // published here: when showShortName is false, ShowShortName is turned off first, so
            // setting ShowFullName true finds the other flag already off.
            var showShortName = (!_context.IsShortName.HasValue || _context.IsShortName.Value) ? true : false;
            ShowShortName = showShortName;
            ShowFullName = !showShortName;

            SetLocalisationResources();
            InitCommands();

            // The state column is shown only when the matter state service allows it for the
            // current auth token. Its header comes from the localisation service's alias rather
            // than a fixed resource key.
            StateColumnVisibility = _matterStateService.ShowStateColumn(_context.AuthToken) ? Visibility.Visible : Visibility.Hidden;
            IDesktopLocalisationService desktopLocalisationService = ServiceLocator.Resolve<IDesktopLocalisationService>();
            StateHeader = desktopLocalisationService.GetStateHeaderAlias();
        }

        /// <summary>
        /// Column and menu labels are read from localisation resources once, during construction.
        /// </summary>
        private void SetLocalisationResources()
        {
            NumberResource = LocalisationUtils.GetResource("matterListView_Number_Label");
            ClientResource = LocalisationUtils.GetResource("matterListView_Client_Label");
            ShortNameResource = LocalisationUtils.GetResource("matterListView_ClientMenu_ShortName_Label");
            FullNameResource = LocalisationUtils.GetResource("matterListView_ClientMenu_FullName_Label");
            MatterTypeResource = LocalisationUtils.GetResource("matterListView_MatterType_Label");
            OtherResource = LocalisationUtils.GetResource("matterListView_Other_Label");
            ResponsibleResource = LocalisationUtils.GetResource("matterListView_Responsible_Label");
            StatusResource = LocalisationUtils.GetResource("matterListView_Status_Label");
        }

        /// <summary>
        /// Binds the grid's selection, double-click and sort interactions to their handlers.
        /// </summary>
        private void InitCommands()
        {
            MatterSelectionChangedCommand = new DelegateCommand(MatterSelectionChanged);
            MatterDoubleClickCommand = new DelegateCommand(ExecuteMatterDoubleClickCommand);
            OnUserSortCommand = new RelayCommand<SortParams>(OnUserSortCommandExecuted);
        }

        /// <summary>
        /// Shows the loading indicator and fetches matters for the context's staff member, passing
        /// the stored SearchTerm to the service. It then filters and sorts them locally with the
        /// current sort settings. Assigning FilteredMatterList also triggers the single-match
        /// auto-selection.
        /// </summary>
        internal async Task InitData(bool includeArchived = false)
        {
            LoadingDataVisibility = Visibility.Visible;
            // The service receives the search term as well, and FilterAndSearchMatters applies it
            // again locally through MatterSearchMatcher.
            fullMatterList = await _matterListService.GetMatterList(_context.StaffId, _context.AuthToken, SearchTerm, includeArchived);
            FilteredMatterList = FilterAndSearchMatters(fullMatterList, SortMemberPath, SortDirection);
            LoadingDataVisibility = Visibility.Hidden;
        }

        #region Bindables
        public string NumberResource
        {
            get { return _numberResource; }
            set { SetProperty(ref _numberResource, value); }
        }
        public string ClientResource
        {
            get { return _clientResource; }
            set { SetProperty(ref _clientResource, value); }
        }
        public string ShortNameResource
        {
            get { return _shortNameResource; }
            set { SetProperty(ref _shortNameResource, value); }
        }
        public string FullNameResource
        {
            get { return _fullNameResource; }
            set { SetProperty(ref _fullNameResource, value); }
        }
        public string MatterTypeResource
        {
            get { return _matterTypeResource; }
            set { SetProperty(ref _matterTypeResource, value); }
        }
        public string OtherResource
        {
            get { return _otherResource; }
            set { SetProperty(ref _otherResource, value); }
        }
        public string ResponsibleResource
        {
            get { return _responsibleResource; }
            set { SetProperty(ref _responsibleResource, value); }
        }
        public string StatusResource
        {
            get { return _statusResource; }
            set { SetProperty(ref _statusResource, value); }
        }

        /// <summary>
        /// Setting this list also reruns SingleMatterSelectionCheck, so every new filter result
        /// either clears the selection or auto-selects a matter.
        /// </summary>
        public List<MatterInfo> FilteredMatterList
        {
            get { return filteredMatterList; }
            set
            {
                SetProperty(ref filteredMatterList, value);
                SingleMatterSelectionCheck();
            }
        }
        public ListSortDirection? SortDirection
        {
            get { return _sortDirection; }
            set { SetProperty(ref _sortDirection, value); }
        }
        public string SortMemberPath
        {
            get { return _sortMemberPath; }
            set { SetProperty(ref _sortMemberPath, value); }
        }

        public Visibility LoadingDataVisibility
        {
            get { return loadingDataVisibility; }
            set { SetProperty(ref loadingDataVisibility, value); }
        }
        /// <summary>
        /// ShowShortName and ShowFullName are kept mutually exclusive. Turning one on while the
        /// other is on turns the other off and publishes IsShortNameChangedEvent with the final
        /// ShowShortName value. Turning a flag off never turns the other on.
        /// </summary>
        public bool ShowShortName
        {
            get => _showShortName;
            set
            {
                SetProperty(ref _showShortName, value);
                if (ShowFullName && _showShortName)
                {
                    ShowFullName = false;
                    _eventAggregator.GetEvent<IsShortNameChangedEvent>().Publish(ShowShortName);
                }
            }
        }
        public bool ShowFullName
        {
            get => _showFullName;
            set
            {
                SetProperty(ref _showFullName, value);
                // Example: with the short name shown, setting ShowFullName true sets ShowShortName
                // false through its setter, whose own check is then false. Exactly one event,
                // carrying false, is published from here.
                if (ShowShortName && _showFullName)
                {
                    ShowShortName = false;
                    _eventAggregator.GetEvent<IsShortNameChangedEvent>().Publish(ShowShortName);
                }
            }
        }

        /// <summary>
        /// Every selection change is mirrored into the shared context, including null, so code
        /// reading the context sees the current matter.
        /// </summary>
        public MatterInfo SelectedMatter
        {
            get => _selectedMatter;
            set
            {
                SetProperty(ref _selectedMatter, value);
                _context.SelectedMatter = _selectedMatter;
            }
        }

        public Visibility StateColumnVisibility
        {
            get { return _stateColumnVisibility; }
            set { SetProperty(ref _stateColumnVisibility, value); }
        }

        public string StateHeader
        {
            get { return _stateHeader; }
            set { SetProperty(ref _stateHeader, value); }
        }

        #endregion

        #region Commands
        public ICommand OnUserSortCommand { get; set; }
        public ICommand RandomSortCommand { get; set; }
        #endregion

        #region Commands Execution Handlers
        /// <summary>
        /// Filter labels are lowercased here to match the lowercase case labels in
        /// FilterAndSearchMatters. Each of these three handlers stores its value and starts a fresh
        /// fetch using the stored archive flag. The returned task is not awaited, so the handler
        /// returns before the list updates.
        /// </summary>
        public void MatterFilterChanged(string selectedFilter)
        {
            this.SelectedFilter = selectedFilter.ToLower();
            InitData(this.IncludeArchived);
        }

        public void MatterSearchChanged(string searchString)
        {
            this.SearchTerm = searchString;
            InitData(this.IncludeArchived);
        }

        public void MatterIncludeArchivedChanged(bool includeArchived)
        {
            this.IncludeArchived = includeArchived;
            InitData(this.IncludeArchived);
        }

        #endregion

        #region Helpers        
        /// <summary>
        /// Chooses the subset named by SelectedFilter, then sorts it in place with the given member
        /// and direction. A null or unrecognised filter falls through to the all-matters branch.
        /// </summary>
        private List<MatterInfo> FilterAndSearchMatters(List<MatterInfo> fullMatterList, string sortMemberPath, ListSortDirection? direction)
        {
            List<MatterInfo> filteredMatterList = null;
            // Every branch except "suggested matters" also requires the search term to match via
            // MatterSearchMatcher. The "my" filters compare the matter's staff role ids with the
            // context's StaffId, and "all my current matters" accepts any of the four roles.
            switch (SelectedFilter?.ToLower())
            {
                case "all matters":
                default:
                    filteredMatterList = fullMatterList.Where(m => SearchTermMatch(m, SearchTerm)).ToList();
                    break;
                case "current matters":
                    filteredMatterList = fullMatterList.Where(m => m.IsCurrent && SearchTermMatch(m, SearchTerm)).ToList();
                    break;
                case "all my current matters":
                    filteredMatterList = fullMatterList.Where(m => m.IsCurrent && SearchTermMatch(m, SearchTerm) &&
                                                             (m.StaffResponsible == _context.StaffId ||
                                                              m.StaffActing == _context.StaffId ||
                                                              m.StaffAssisting == _context.StaffId ||
                                                              m.StaffCredit == _context.StaffId)).ToList();
                    break;
                case "my current matters - responsible":
                    filteredMatterList = fullMatterList.Where(m => m.IsCurrent && SearchTermMatch(m, SearchTerm) && m.StaffResponsible == _context.StaffId).ToList();
                    break;
                case "my current matters - acting":
                    filteredMatterList = fullMatterList.Where(m => m.IsCurrent && SearchTermMatch(m, SearchTerm) && m.StaffActing == _context.StaffId).ToList();
                    break;
                case "my current matters - assisting":
                    filteredMatterList = fullMatterList.Where(m => m.IsCurrent && SearchTermMatch(m, SearchTerm) && m.StaffAssisting == _context.StaffId).ToList();
                    break;
                case "my current matters - credit":
                    filteredMatterList = fullMatterList.Where(m => m.IsCurrent && SearchTermMatch(m, SearchTerm) && m.StaffCredit == _context.StaffId).ToList();
                    break;
                // Suggested matters ignore SearchTerm and match any word of the context's
                // suggested search text. When nothing matches, a ToggleMatterFilter event asks for
                // a fallback filter: the context's saved filter, or "All Matters" when none is
                // saved or the saved one is "Suggested Matters" itself. Example: a saved "Current
                // Matters" with no suggestions found publishes "Current Matters". If the suggested
                // text is blank, the result stays null.
                case "suggested matters":
                    if (!string.IsNullOrWhiteSpace(_context.SuggestedMatterSearch))
                    {
                        filteredMatterList = SplitAndSearch(_context.SuggestedMatterSearch);
                        if (filteredMatterList == null || filteredMatterList.Count == 0)
                        {
                            var matterFilter = "All Matters";
                            if (!string.IsNullOrWhiteSpace(_context.SelectedMatterFilter))
                            {
                                matterFilter = _context.SelectedMatterFilter == "Suggested Matters" ? "All Matters" : _context.SelectedMatterFilter;
                            }
                            else
                            {
                                matterFilter = "All Matters";
                            }
                            _eventAggregator.GetEvent<ToggleMatterFilter>().Publish(matterFilter);
                        }
                    }
                    break;
            }

            // Sorting uses the parameters passed in, which differ from the SortMemberPath property
            // when this is called from the sort command.
            this.SortList(filteredMatterList, sortMemberPath, direction.Value);
            return filteredMatterList;
        }

        /// <summary>
        /// Auto-selects and announces the matter only when exactly one is listed. Zero matters,
        /// several matters or a null list clear the selection, and clearing does not publish
        /// MatterSelectionChangedEvent.
        /// </summary>
        private void SingleMatterSelectionCheck()
        {
            if (FilteredMatterList?.Count == 0 || FilteredMatterList?.Count > 1)
                this.SelectedMatter = null;
            else if (FilteredMatterList?.Count == 1)
            {
                this.SelectedMatter = FilteredMatterList[0];
                MatterSelectionChanged();
            }
            else
                this.SelectedMatter = null;
        }
        /// <summary>
        /// Selects without publishing MatterSelectionChangedEvent, unlike the single-match path.
        /// </summary>
        internal void SelectFirstMatter()
        {
            if (FilteredMatterList?.Count > 0)
                SelectedMatter = FilteredMatterList[0];
        }

        private bool SearchTermMatch(MatterInfo matterInfo, string searchTerm)
        {
            return MatterSearchMatcher.IsMatch(matterInfo, searchTerm);
        }

        /// <summary>
        /// Splits the text on spaces into words, dropping empty entries, and keeps a matter if any
        /// word occurs case-insensitively in any listed field. By operator precedence, the
        /// IsCurrent check applies only to the FirstDescription match, so matches on the other
        /// fields keep non-current matters too. Example: "lease 42" keeps a matter whose FileNumber
        /// contains "42". Blank text, or text with no words, throws an exception carrying a
        /// localised message.
        /// </summary>
        private List<MatterInfo> SplitAndSearch(string searchText)
        {
            string[] searchStringParts;
            if (!string.IsNullOrWhiteSpace(searchText))
            {
                searchStringParts = searchText.Split(new[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                if (searchStringParts.Length > 0)
                {
                    return fullMatterList.Where(m => (m.IsCurrent && MatchesWithAny(searchStringParts, m.FirstDescription)
                       || MatchesWithAny(searchStringParts, m.SecondDescription)
                       || MatchesWithAny(searchStringParts, m.CustomDescription)
                       || MatchesWithAny(searchStringParts, m.FileNumber)
                       || MatchesWithAny(searchStringParts, m.StaffInitials)
                       || MatchesWithAny(searchStringParts, m.MatterStatus)
                       || MatchesWithAny(searchStringParts, m.MatterState)
                       || MatchesWithAny(searchStringParts, m.MatterType))).ToList();
                }
                else
                {
                    throw new Exception(LocalisationUtils.GetResource("messageBox_InvalidSearchText_Error"));
                }
            }
            else
            {
                throw new Exception(LocalisationUtils.GetResource("messageBox_InvalidSearchText_Error"));
            }
        }

        /// <summary>
        /// Case-insensitive substring test. For a null field the null-conditional result is null,
        /// which is not &gt;= 0, so a null field never matches.
        /// </summary>
        private bool MatchesWithAny(string[] stringToMatch, string inputString)
        {
            foreach (string stringPart in stringToMatch)
            {
                if (inputString?.IndexOf(stringPart, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    return true;
                }
            }
            return false;
        }
        private void MatterSelectionChanged()
        {
            _eventAggregator.GetEvent<MatterSelectionChangedEvent>().Publish(SelectedMatter);
        }

        /// <summary>
        /// Closes the window only when a matter is selected; with no selection the double-click
        /// does nothing.
        /// </summary>
        private void ExecuteMatterDoubleClickCommand()
        {
            if (SelectedMatter != null)
            {
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
        }

        #endregion

        #region Utility Method
        /// <summary>
        /// Publishes the view model's current SortDirection and SortMemberPath properties, not the
        /// values in param, and reuses one MatterSortInfo instance across calls. The list is then
        /// refiltered from the cached full list and sorted by param's member and direction, without
        /// refetching.
        /// </summary>
        private void OnUserSortCommandExecuted(SortParams param)
        {
            if (_matterSortInfo == null)
            {
                _matterSortInfo = new MatterSortInfo();
            }
            _matterSortInfo.SortDirection = SortDirection.Value;
            _matterSortInfo.SortMemberPath = SortMemberPath;
            _eventAggregator.GetEvent<MatterListSortChangedEvent>().Publish(_matterSortInfo);
            FilteredMatterList = FilterAndSearchMatters(fullMatterList, param.SortMemberPath, param.SortDirection);
        }

        /// <summary>
        /// Sorts in place by the named public property, read through reflection. A null or empty
        /// column name leaves the order unchanged. Values are compared with
        /// Comparer&lt;object&gt;.Default, which uses their IComparable implementation, and the
        /// multiplier flips the result for descending order. Example: comparing "B" with "A" gives
        /// a positive result, and multiplying by -1 under Descending makes it negative, so "B"
        /// comes first. List.Sort is not stable, so items with equal keys may change their relative
        /// order.
        /// </summary>
        public void SortList<T>(List<T> list, string columnName, ListSortDirection direction)
        {
            if (!string.IsNullOrEmpty(columnName))
            {
                PropertyInfo prop = typeof(T).GetProperty(columnName);
                int multiplier = direction == ListSortDirection.Descending ? -1 : 1;

                list.Sort((t1, t2) =>
                {
                    object v1 = prop.GetValue(t1);
                    object v2 = prop.GetValue(t2);
                    return multiplier * Comparer<object>.Default.Compare(v1, v2);
                });
            }
        }
        #endregion
    }
}
