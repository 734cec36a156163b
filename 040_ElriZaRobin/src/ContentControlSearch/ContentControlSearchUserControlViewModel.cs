/*
 * Drives the content control search panel. Typing into SearchText searches the current document
 * from the shared context and refills Items. LoadSearchResultManually instead shows results passed
 * in from outside and locks the search box. The _isManuallyLoadedSearchResults flag separates the
 * two modes, and Search returns early while it is set, so the order in which the flag and
 * SearchText are assigned decides whether a search runs. Selecting an item selects its content
 * control in the document and builds a preview line.
 */
using ElriZa.Content.Contracts;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Mvvm;
using System;
using System.Collections.ObjectModel;
using System.Linq;

namespace ElriZa.Robin.ContentControlSearch
{
    public class ContentControlSearchUserControlViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private readonly string _applicationName;
        private readonly IContext _context;
        private readonly IContentControlSearchService _contentControlSearchService;

        private string _SearchResultCount;
        private string _searchText = string.Empty;
        private bool _searchTextIsEnabled = true;
        private bool _isManuallyLoadedSearchResults;
        private string _previewText = string.Empty;

        private string _titleResource;
        private string _searchFieldsResource;
        private string _noSearchResultsResource;
        private string _noSearchResultsGetStartedResource;
        private string _previewResource;

        public DelegateCommand SelectContentControlCommand { get; private set; }
        public DelegateCommand ClearSearchCommand { get; private set; }

        /// <summary>
        /// The context comes in through the constructor, while the search service and the
        /// application options are taken from the service locator. Items is created before
        /// UpdateSearchResultCount, so the count text starts from an empty list.
        /// </summary>
        public ContentControlSearchUserControlViewModel(IContext context)
        {
            _logger = LoggerFactory.Create<ContentControlSearchUserControlViewModel>();
            _context = context;
            _contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();

            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;

            SelectContentControlCommand = new DelegateCommand(ExecuteSelectContentControlCommand);
            ClearSearchCommand = new DelegateCommand(ExecuteClearSearchCommand);
            Items = new ObservableCollection<ContentControlSearchResult>();
            UpdateSearchResultCount();
            SetLocalisationResources();
        }

        public string SearchResultCount
        {
            get { return _SearchResultCount; }
            set { SetProperty(ref _SearchResultCount, value); }
        }

        public string SearchText
        {
            get { return _searchText; }
            set
            {
                // SetProperty returns true only when the value actually changes. Assigning the
                // same text again runs no search, and each real change searches at once.
                if (SetProperty(ref _searchText, value))
                {
                    Search(_searchText);
                }
            }
        }

        public bool SearchTextIsEnabled
        {
            get { return _searchTextIsEnabled; }
            set
            {
                SetProperty(ref _searchTextIsEnabled, value);
                // The two flags are kept opposite. Disabling the search box marks the results as
                // manually loaded, and enabling it clears that mark.
                IsManuallyLoadedSearchResults = !value;
            }
        }

        public bool IsManuallyLoadedSearchResults
        {
            get { return _isManuallyLoadedSearchResults; }
            set { SetProperty(ref _isManuallyLoadedSearchResults, value); }
        }

        public string PreviewText
        {
            get { return _previewText; }
            set { SetProperty(ref _previewText, value); }
        }

        public string TitleResource
        {
            get { return _titleResource; }
            set { SetProperty(ref _titleResource, value); }
        }

        public string SearchFieldsResource
        {
            get { return _searchFieldsResource; }
            set { SetProperty(ref _searchFieldsResource, value); }
        }

        public string NoSearchResultsResource
        {
            get { return _noSearchResultsResource; }
            set { SetProperty(ref _noSearchResultsResource, value); }
        }

        public string NoSearchResultsGetStartedResource
        {
            get { return _noSearchResultsGetStartedResource; }
            set { SetProperty(ref _noSearchResultsGetStartedResource, value); }
        }

        public string PreviewResource
        {
            get { return _previewResource; }
            set { SetProperty(ref _previewResource, value); }
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("contentControlSearchUserControl_Title");
            SearchFieldsResource = LocalisationUtils.GetResource("contentControlSearchUserControl_SearchFieldsPlaceholder_Label");
            NoSearchResultsResource = LocalisationUtils.GetResource("contentControlSearchUserControl_TxtNoSearchResults_Label");
            NoSearchResultsGetStartedResource = LocalisationUtils.GetResource("contentControlSearchUserControl_TxtNoSearchResultsGetStarted_Label");
            PreviewResource = LocalisationUtils.GetResource("previewUserControl_ContentControlSearchHeaderText_Label");
        }

        public void ExecuteSelectContentControlCommand()
        {
            try
            {
                // Does nothing unless an item with a non-null Field is selected.
                if (_selectedItem != null && _selectedItem.Field != null)
                {
                    ContentControlUtils.SelectContentControl(_context.CurrentDocument.WordDocument, _selectedItem.Field);
                    // The preview joins the text before the field, the field text and the text
                    // after it with single spaces.
                    PreviewText = $"{_selectedItem.BeforeFieldText} {_selectedItem.FieldText} {_selectedItem.AfterFieldText}";
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
                // A content control removed from the document after the search gives this message,
                // and the stale result is dropped from the list instead of being reported. Any
                // other failure is logged and shown to the user.
                if (e.Message.Equals("Object has been deleted."))
                {
                    Items.Remove(SelectedItem);
                }
                else
                {
                    ErrorHandlerUtils.ShowUnexpectedError(e, "Northwind", "");
                }
            }
        }

        public void ExecuteClearSearchCommand()
        {
            try
            {
                Items.Clear();
                UpdateSearchResultCount();
                // Items was cleared while the manual flag may still be set. In manual mode this
                // reset therefore hits the early return in Search, and the list stays empty.
                // Outside manual mode, if the text was not already empty, the reset runs Search
                // with an empty string, and Items is replaced by whatever the service returns for
                // it.
                SearchText = string.Empty;
                IsManuallyLoadedSearchResults = false;
                SearchTextIsEnabled = true;
            }
            catch (Exception e)
            {
                _logger.Error(e);
                ErrorHandlerUtils.ShowUnexpectedError(e, "Northwind", "");
            }
        }

        public void LoadSearchResultManually(FindInDocumentResult findInDocumentResult, string fieldName, MappingType mappingType)
        {
            try
            {
                // The flag is set before SearchText so that writing the generated message into the
                // search box starts no search for that message.
                IsManuallyLoadedSearchResults = true;
                SearchText = GenerateManualModeMessage(fieldName, mappingType);
                // Its setter also sets IsManuallyLoadedSearchResults to true.
                SearchTextIsEnabled = false;

                // The list is replaced by a new collection rather than filled in place, and the
                // Items setter raises the change notification for bindings.
                Items = new ObservableCollection<ContentControlSearchResult>(findInDocumentResult.SearchResults);

                UpdateSearchResultCount();
                SelectFirstItem();
            }
            catch (Exception e)
            {
                _logger.Error(e);
                ErrorHandlerUtils.ShowUnexpectedError(e, "Northwind", "");
            }
        }

        /// <summary>
        /// Picks a localised label for the mapping type. Any type other than Question, Calculation
        /// or AppData falls back to the field label. The message resource is then formatted with
        /// the label as {0} and the field name as {1}.
        /// </summary>
        private string GenerateManualModeMessage(string fieldName, MappingType mappingType)
        {
            var mappingTypeResource = string.Empty;
            switch (mappingType)
            {
                case MappingType.Question:
                    mappingTypeResource = LocalisationUtils.GetResource("contentControlSearchUserControl_Question_MappingType");
                    break;
                case MappingType.Calculation:
                    mappingTypeResource = LocalisationUtils.GetResource("contentControlSearchUserControl_Calculation_MappingType");
                    break;
                case MappingType.AppData:
                    mappingTypeResource = LocalisationUtils.GetResource("contentControlSearchUserControl_AppData_MappingType");
                    break;
                default:
                    mappingTypeResource = LocalisationUtils.GetResource("contentControlSearchUserControl_Field_MappingType");
                    break;
            }

            return string.Format(LocalisationUtils.GetResource("contentControlSearchUserControl_ShowSearchResult_Message"), mappingTypeResource, fieldName);
        }

        private ObservableCollection<ContentControlSearchResult> _items = new ObservableCollection<ContentControlSearchResult>();

        public ObservableCollection<ContentControlSearchResult> Items
        {
            get { return _items; }
            set { SetProperty(ref _items, value); }
        }

        private ContentControlSearchResult _selectedItem;

        public ContentControlSearchResult SelectedItem
        {
            get { return _selectedItem; }
            set { SetProperty(ref _selectedItem, value); }
        }

        /// <summary>
        /// Asks the service for matches in the current document, passing false as the third
        /// argument. The results replace Items, the count is refreshed and the first result is
        /// selected.
        /// </summary>
        private void Search(string searchText)
        {
            if (_isManuallyLoadedSearchResults)
            {
                return;
            }

            var searchResults = _contentControlSearchService.Search(_context.CurrentDocument, searchText, false);
            Items = new ObservableCollection<ContentControlSearchResult>(searchResults);
            UpdateSearchResultCount();
            SelectFirstItem();
        }

        private void UpdateSearchResultCount()
        {
            // Reads the backing field, so it reflects whichever collection Items holds now. An
            // empty list formats a zero into the localised message.
            SearchResultCount = string.Format(LocalisationUtils.GetResource("contentControlSearchUserControl_SearchResultCount_Message"), _items.Count);
        }

        private void SelectFirstItem()
        {
            // With no results, the previous SelectedItem is left unchanged rather than cleared.
            if (Items.Count > 0)
            {
                SelectedItem = Items.First();
            }
        }
    }
}
