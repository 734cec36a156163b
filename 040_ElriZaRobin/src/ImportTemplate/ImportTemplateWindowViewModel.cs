/*
 * Backs the template import window. At construction it downloads every content app entry, archived
 * ones included, keeps that full list, and shows only the unarchived entries. The search text and
 * the archived switch rebuild the shown list from the full one. The window calls
 * SelectCurrentTemplate once to preselect the context's current template. Import fetches the
 * chosen app's XML, parses it into a LeapTemplate, stores it in Output and closes the window
 * through CloseWindowEvent; Cancel closes it with false.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services;
using ElriZa.Services.DI;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Core;
using ElriZa.Utilities.Extensions;
using Newtonsoft.Json.Linq;
using ElriZa.Templates.AppData;
using ElriZa.Templates;
using System.Xml.XPath;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ElriZa.Robin.ImportTemplate
{
    public class ImportTemplateWindowViewModel : BindableBase
    {
        private readonly IContentAppManagementApiService _contentAppManagementApiService;
        private readonly IContext _context;
        private readonly IEventAggregator _eventAggregator;

        public ImportTemplateWindowViewModel(IContext context, IEventAggregator eventAggregator)
        {
            _context = context;
            _eventAggregator = eventAggregator;
            // The API service comes from the service locator, not the constructor, so only the
            // context and event aggregator are injected.
            _contentAppManagementApiService = ServiceLocator.Resolve<IContentAppManagementApiService>();
            SetLocalisationResources();
            InitCommands();
            // The list loads synchronously here, so originalContentAppsList is filled before the
            // window calls SelectCurrentTemplate or any filter runs.
            LoadContentAppXmlListFromApi();
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("importTemplateWindow_Title");
            HeaderResource = LocalisationUtils.GetResource("importTemplateWindow_Header_Label");
            ShowArchivedResource = LocalisationUtils.GetResource("importTemplateWindow_ShowArchived_Label");
            IdResource = LocalisationUtils.GetResource("importTemplateWindow_ID_Label");
            NameResource = LocalisationUtils.GetResource("importTemplateWindow_Name_Label");
            DateModifiedResource = LocalisationUtils.GetResource("importTemplateWindow_DateModified_Label");
            CancelResource = LocalisationUtils.GetResource("importTemplateWindow_CancelButton_Label");
            ImportResource = LocalisationUtils.GetResource("importTemplateWindow_ImportButton_Label");
        }

        private void InitCommands()
        {
            // Import stays disabled until an entry is selected; the SelectedContentApp setter
            // re-queries it.
            ImportCommand = new DelegateCommand(ExecuteImportCommand, CanExecuteImportCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            ShowArchivedCommand = new DelegateCommand(ExecuteShowArchivedCommand);
        }

        public DelegateCommand ImportCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        public DelegateCommand ShowArchivedCommand { get; private set; }
        public ImportTemplateOutput Output { get; set; }

        private string _titleResource;
        public string TitleResource
        {
            get { return _titleResource; }
            set { SetProperty(ref _titleResource, value); }
        }

        private string _headerResource;
        public string HeaderResource
        {
            get { return _headerResource; }
            set { SetProperty(ref _headerResource, value); }
        }

        private string _showArchivedResource;
        public string ShowArchivedResource
        {
            get { return _showArchivedResource; }
            set { SetProperty(ref _showArchivedResource, value); }
        }

        private string _idResource;
        public string IdResource
        {
            get { return _idResource; }
            set { SetProperty(ref _idResource, value); }
        }

        private string _nameResource;
        public string NameResource
        {
            get { return _nameResource; }
            set { SetProperty(ref _nameResource, value); }
        }

        private string _dateModifiedResource;
        public string DateModifiedResource
        {
            get { return _dateModifiedResource; }
            set { SetProperty(ref _dateModifiedResource, value); }
        }

        private string _cancelResource;
        public string CancelResource
        {
            get { return _cancelResource; }
            set { SetProperty(ref _cancelResource, value); }
        }

        private string _importResource;
        public string ImportResource
        {
            get { return _importResource; }
            set { SetProperty(ref _importResource, value); }
        }


        private bool _showArchived;

        /// <summary>
        /// Changing this alone doesn't refilter; ShowArchivedCommand applies the new value.
        /// </summary>
        public bool ShowArchived
        {
            get { return _showArchived; }
            set { SetProperty(ref _showArchived, value); }
        }

        /// <summary>
        /// The list currently shown; loading and Filter replace it with a new collection each time
        /// rather than editing it in place.
        /// </summary>
        private ObservableCollection<ContentAppXmlInfo> _items = new ObservableCollection<ContentAppXmlInfo>();

        public ObservableCollection<ContentAppXmlInfo> Items
        {
            get { return _items; }
            set { SetProperty(ref _items, value); }
        }


        private string _filterTerm;
        public string FilterTerm
        {
            get { return _filterTerm; }
            set
            {
                SetProperty(ref _filterTerm, value);
                // Every change of the search text refilters at once, keeping the current archived
                // setting.
                Filter(_filterTerm, ShowArchived);
            }
        }

        private ContentAppXmlInfo _SelectedContentApp;
        public ContentAppXmlInfo SelectedContentApp
        {
            get { return _SelectedContentApp; }
            set
            {
                SetProperty(ref _SelectedContentApp, value);
                // Raising CanExecuteChanged makes the Import button enable or disable along with
                // the selection.
                ImportCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Set by SelectCurrentTemplate from the matched entry's position in Items.
        /// </summary>
        private int _SelectedContentAppIndex;
        public int SelectedContentAppIndex
        {
            get { return _SelectedContentAppIndex; }
            set { SetProperty(ref _SelectedContentAppIndex, value); }
        }

        /// <summary>
        /// Assigned by the import command from the parser's result; null until then.
        /// </summary>
        private LeapTemplate _Template;
        public LeapTemplate Template
        {
            get => _Template;
        }

        /// <summary>
        /// Every entry from the API, archived ones included, sorted by Id; filters always start
        /// from this list, never from Items.
        /// </summary>
        private ObservableCollection<ContentAppXmlInfo> originalContentAppsList;
        private void LoadContentAppXmlListFromApi()
        {
            // Requesting archived entries too lets the archived switch work locally without
            // another call.
            var infoList = _contentAppManagementApiService.GetContentAppsList(_context.CurrentTalveRexumentInfo.Token, showArchived: true).ToObject<List<ContentAppXmlInfo>>();
            // Region "au" or "uk", matched exactly in lowercase, gets day-first dates and every
            // other region month-first; h is a 12-hour clock without a leading zero and tt is the
            // AM/PM marker.
            var dateFormat = _context.CurrentTalveRexumentInfo.Region == "au" || _context.CurrentTalveRexumentInfo.Region == "uk"
                ? "dd/MM/yyyy h:mm:ss tt"
                : "MM/dd/yyyy h:mm:ss tt";
            foreach (var ctItem in infoList)
            {
                ctItem.FormattedModifiedDate = ctItem.LastModifiedDateTime.ToString(dateFormat);
            }

            // Default string ordering, not numeric: Ids "T10" and "T2" sort as "T10", then "T2".
            infoList = infoList.OrderBy(a => a.Id).ToList();
            originalContentAppsList = new ObservableCollection<ContentAppXmlInfo>(infoList);
            // Starts with no search filter and without archived entries, matching ShowArchived's
            // default of false.
            Items = new ObservableCollection<ContentAppXmlInfo>(originalContentAppsList.Where(t => !t.Archived));
        }

        /// <summary>
        /// Returns true when the context names a template whose Id matches an entry ignoring case,
        /// so "abc" finds "ABC". A match whose archived state differs from ShowArchived flips the
        /// switch and rebuilds Items, and its position becomes SelectedContentAppIndex. A blank or
        /// unmatched name returns false and changes nothing.
        /// </summary>
        public bool SelectCurrentTemplate()
        {
            bool show = false;

            if (!string.IsNullOrWhiteSpace(_context.CurrentTemplate))
            {
                var selected = originalContentAppsList.FirstOrDefault(a => a.Id.ToLower() == _context.CurrentTemplate.ToLower());
                if (selected != null)
                {
                    if (selected.Archived != ShowArchived)
                    {
                        ShowArchived = selected.Archived;
                        // An empty term shows every entry of the chosen archived state, so the
                        // match is sure to be in Items; the FilterTerm property itself is left as
                        // it was.
                        Filter(string.Empty, ShowArchived);
                    }
                    // IndexOf compares references here; Items is built from
                    // originalContentAppsList, where the match came from, so the same object is
                    // found.
                    SelectedContentAppIndex = Items.IndexOf(selected);
                    show = true;
                }
            }

            return show;
        }

        /// <summary>
        /// A blank or null term matches everything; otherwise an entry matches when its Name or Id
        /// contains the term ignoring case, so "inv" matches "Invoice". Archived entries are
        /// dropped unless showArchived is true. The result replaces Items as a new collection, so
        /// bindings see a single property change.
        /// </summary>
        private void Filter(string searchTerm, bool showArchived)
        {
            if (showArchived)
            {
                Items = new ObservableCollection<ContentAppXmlInfo>(originalContentAppsList.Where(t => string.IsNullOrWhiteSpace(searchTerm) ||
                                                                                     t.Name.IndexOf(searchTerm, StringComparison.InvariantCultureIgnoreCase) >= 0 
                                                                                     || t.Id.IndexOf(searchTerm, StringComparison.InvariantCultureIgnoreCase) >= 0));
            }
            else
            {
                Items = new ObservableCollection<ContentAppXmlInfo>(originalContentAppsList.Where(t => (
                        string.IsNullOrWhiteSpace(searchTerm) || t.Name.IndexOf(searchTerm, StringComparison.InvariantCultureIgnoreCase) >= 0 || t.Id.IndexOf(searchTerm, StringComparison.InvariantCultureIgnoreCase) >= 0)
                    && !t.Archived));
            }
        }

        /// <summary>
        /// Nothing happens when no entry is selected, and the window stays open when the parser
        /// returns null.
        /// </summary>
        private async void ExecuteImportCommand()
        {
            if (_SelectedContentApp != null)
            {
                var contentAppXmlParser = new ContentAppXmlParser();
                // The XML is fetched by the selected entry's Id, using the same token as the list
                // request.
                string xml = await _contentAppManagementApiService.GetContentAppXml(_context.CurrentTalveRexumentInfo.Token, _SelectedContentApp.Id);

                _Template = contentAppXmlParser.Parse(xml.Unquote(), _context.CurrentTalveRexumentInfo.Region);
                if (_Template != null)
                {
                    // An Output that already exists is kept unchanged; a new one holding the
                    // parsed template is created only the first time.
                    Output = Output ?? new ImportTemplateOutput { SelectedLeapTemplate = _Template };
                    _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
                }
            }
        }

        private bool CanExecuteImportCommand()
        {
            return SelectedContentApp != null;
        }

        private void ExecuteCancelCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private void ExecuteShowArchivedCommand()
        {
            // Reapplies the current search text under the new archived setting.
            Filter(FilterTerm, ShowArchived);
        }
    }

    /// <summary>
    /// One content app entry as deserialised from the API list; FormattedModifiedDate is filled in
    /// after loading, from LastModifiedDateTime in the region's format.
    /// </summary>
    public class ContentAppXmlInfo
    {
        public string Id { get; set; }
        public string Name { get; set; }

        public DateTime LastModifiedDateTime { get; set; }

        public string FormattedModifiedDate { get; set; }

        public bool Archived { get; set; }
    }
}
