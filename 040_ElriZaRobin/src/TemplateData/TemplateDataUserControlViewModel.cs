/*
 * Backs a WPF pane that lists the current document's template data fields and e-notes as a
 * filterable tree, previews the selected entry and inserts it into the Word document in several
 * forms. Template data is read from ITemplateDataStore into the shared
 * _context.CurrentTemplateData and converted into TemplateItem rows by the item service. Those
 * rows are exposed through Items, whose default collection view is filtered by SearchText. Changes
 * are broadcast and received through Prism's TemplateDataChangedEvent: this view model tags its
 * own with "templateData" and handles events tagged "enotes" differently. Insert commands hand the
 * selected item to the field service, while a reset goes out through the Word event processor and
 * its outcome comes back through two events.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;
using System;
using System.Threading.Tasks;
using System.Xml.Linq;
using ElriZa.Content.Enotes;
using ElriZa.Content.Interop;
using ElriZa.Content.Repository;
using ElriZa.Content.Utils;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Enotes;
using ElriZa.Robin.Facade;
using ElriZa.Robin.ImportTemplate;
using ElriZa.Robin.InsertFieldsPane;
using ElriZa.Robin.TemplateData.Models;
using ElriZa.Robin.TemplateData.Services;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ElriZa.Templates.AppData;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.TemplateData
{
    public partial class TemplateDataUserControlViewModel : BindableBase
    {
        /// <summary>
        /// Marker that command parameters are compared against. Only a parameter exactly equal to
        /// it makes InsertEnoteField and InsertFieldFromEnote treat the insertion as repeating; any
        /// other string, including empty or null, means not repeating. The two default insert
        /// commands pass it only for RepeatingEnoteFieldAndIndex items.
        /// </summary>
        private const string ENOTE_REPEATING = "isRepeating";

        private readonly ILogger _logger;
        /// <summary>
        /// Shared input holding the current document and its template data. This view model both
        /// reads and replaces CurrentTemplateData on it, and the same object is also handed to
        /// EnotesUserControlViewModel in the constructor.
        /// </summary>
        private readonly ITemplateDataInput _context;
        private readonly IEventAggregator _eventAggregator;
        private readonly ITemplateDataMetadataService _templateDataMetaDataService;
        private readonly IContentAppManagementApiService _contentAppManagementApiService;
        private readonly ITemplateItemService _templateItemService;
        private readonly ITemplateDataFieldService _templateDataFieldService;
        private readonly ITemplateDataMergeService _templateDataMergeService;
        private readonly IContentControlSearchService _contentControlSearchService;
        /// <summary>
        /// Reads the template stored in a document and saves it back. LoadTemplateData,
        /// LoadPreviewText and SaveTemplateData all go through this resolved instance.
        /// </summary>
        private readonly ITemplateDataStore _templateDataStore;
        /// <summary>
        /// Default collection view over the current Items collection. It is null until Items is
        /// first assigned, and it is replaced by a new view carrying the FilterItem filter whenever
        /// Items is replaced.
        /// </summary>
        private ICollectionView _itemsView;
        private readonly string _applicationName;
        /// <summary>
        /// Active e-notes table copied from CurrentTemplateData.ActiveEnotes whenever template data
        /// is loaded or replaced by a change event. The two active e-notes insert commands do
        /// nothing while it is null.
        /// </summary>
        private TableValue _activeEnotes;

        public DelegateCommand ImportTemplateDataCommand { get; private set; }
        public DelegateCommand InsertAsCheckboxCommand { get; private set; }
        public DelegateCommand InsertAsRepeatingCheckboxCommand { get; private set; }
        public DelegateCommand InsertRepeatingFieldCommand { get; private set; }
        public DelegateCommand InsertAsSingleTableFieldCommand { get; private set; }
        public DelegateCommand DefaultInsertFieldCommand { get; private set; }
        public DelegateCommand ResetAppDataCommand { get; private set; }
        public DelegateCommand RefreshTemplateDataCommand { get; private set; }
        public DelegateCommand SetContextMenuVisibilityCommand { get; private set; }
        public DelegateCommand DefaultInsertCommand { get; private set; }
        public DelegateCommand<string> InsertIndexCommand { get; private set; }
        public DelegateCommand<string> InsertNoteCommand { get; private set; }
        public DelegateCommand<string> InsertFieldAndIndexCommand { get; private set; }
        public DelegateCommand InsertActiveENotesTableCommand { get; private set; }
        public DelegateCommand InsertActiveENotesCountCommand { get; private set; }
        public DelegateCommand RefreshEnotesCommand { get; private set; }

        /// <summary>
        /// Resolves the services, wires the Word and Prism events and creates every command. Only
        /// after that does it load template data and set the localised labels, so the commands and
        /// subscriptions already exist when the first load runs.
        /// </summary>
        public TemplateDataUserControlViewModel(ITemplateDataInput context, IEventAggregator eventAggregator)
        {
            _logger = LoggerFactory.Create<TemplateDataUserControlViewModel>();
            _context = context;
            _eventAggregator = eventAggregator;
            _templateDataMetaDataService = ServiceLocator.Resolve<ITemplateDataMetadataService>();
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();

            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;
            _templateDataStore = ServiceLocator.Resolve<ITemplateDataStore>();
            // The field service receives the document object that is current at construction,
            // instead of reading _context on each call, so every insertion made through it goes to
            // that object.
            _templateDataFieldService = new TemplateDataFieldService(_context.CurrentDocument);
            _contentAppManagementApiService = ServiceLocator.Resolve<IContentAppManagementApiService>();
            _templateItemService = new TemplateItemService();
            _templateDataMergeService = new TemplateDataMergeService();

            _wordAppEventProcessor = ServiceLocator.Resolve<IWordAppEventProcessor>();
            // ExecuteResetAppDataCommand only sends the reset request. Its outcome arrives through
            // these two events, one for completion and one for a timeout, and both are handled in
            // the WordApp region.
            _wordAppEventProcessor.TemplateDataResetCompleted += WordAppEventProcessor_OnTemplateDataResetCompleted;
            _wordAppEventProcessor.TemplateDataResetTimedOut += WordAppEventProcessor_OnTemplateDataResetTimedOut;

            _contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();

            ImportTemplateDataCommand = new DelegateCommand(ExecuteImportTemplateDataCommand);
            InsertAsCheckboxCommand = new DelegateCommand(ExecuteInsertAsCheckboxCommand);
            InsertAsRepeatingCheckboxCommand = new DelegateCommand(ExecuteInsertAsRepeatingCheckboxCommand);
            InsertRepeatingFieldCommand = new DelegateCommand(ExecuteInsertRepeatingFieldCommand);
            DefaultInsertFieldCommand = new DelegateCommand(ExecuteDefaultInsertFieldCommand);
            InsertAsSingleTableFieldCommand = new DelegateCommand(ExecuteInsertAsSingleTableFieldCommand);

            ResetAppDataCommand = new DelegateCommand(ExecuteResetAppDataCommand);
            RefreshTemplateDataCommand = new DelegateCommand(ExecuteRefreshTemplateDataCommand);
            SetContextMenuVisibilityCommand = new DelegateCommand(ExecuteSetContextMenuVisibilityCommand);
            DefaultInsertCommand = new DelegateCommand(ExecuteDefaultInsertCommand);
            InsertIndexCommand = new DelegateCommand<string>(ExecuteInsertIndexCommand);
            InsertNoteCommand = new DelegateCommand<string>(ExecuteInsertNoteCommand);
            InsertFieldAndIndexCommand = new DelegateCommand<string>(ExecuteInsertFieldAndIndexCommand);
            InsertActiveENotesTableCommand = new DelegateCommand(ExecuteInsertActiveENotesCommand);
            InsertActiveENotesCountCommand = new DelegateCommand(ExecuteInsertActiveENotesCountCommand);

            // The subscription is made before LoadTemplateData runs, so a change event published
            // by that first load also reaches ExecuteTemplateDataChanged in this view model.
            _eventAggregator.GetEvent<TemplateDataChangedEvent>().Subscribe(ExecuteTemplateDataChanged);
            // The e-notes view model gets the same context, aggregator and metadata service. It is
            // created before LoadTemplateData, so it already exists when that load publishes its
            // change event.
            EnotesUserControlViewModelDataContext = new EnotesUserControlViewModel(_context, _eventAggregator, _templateDataMetaDataService);

            // Passing false reuses template data already on the context and reads the store only
            // when none is present there.
            LoadTemplateData(false);

            // Runs last, so every label is set once the rest of the view model is ready.
            SetLocalisationResources();
        }

        #region TemplateDataUserControl Fields

        /// <summary>
        /// Each label property in this region holds a localised string filled once by
        /// SetLocalisationResources. SetProperty raises change notification, so bound controls show
        /// the text even though it is assigned after the other constructor steps.
        /// </summary>
        private string _titleResource;
        public string TitleResource
        {
            get { return _titleResource; }
            set { SetProperty(ref _titleResource, value); }
        }

        private string _loadResource;
        public string LoadResource
        {
            get { return _loadResource; }
            set { SetProperty(ref _loadResource, value); }
        }

        private string _searchAppsResource;
        public string SearchAppsResource
        {
            get { return _searchAppsResource; }
            set { SetProperty(ref _searchAppsResource, value); }
        }

        private string _noAppsResource;
        public string NoAppsResource
        {
            get { return _noAppsResource; }
            set { SetProperty(ref _noAppsResource, value); }
        }

        private string _noAppsGetStartedResource;
        public string NoAppsGetStartedResource
        {
            get { return _noAppsGetStartedResource; }
            set { SetProperty(ref _noAppsGetStartedResource, value); }
        }

        private string _previewResource;
        public string PreviewResource
        {
            get { return _previewResource; }
            set { SetProperty(ref _previewResource, value); }
        }

        private string _insertFieldResource;
        public string InsertFieldResource
        {
            get { return _insertFieldResource; }
            set { SetProperty(ref _insertFieldResource, value); }
        }

        private string _insertCheckboxResource;
        public string InsertCheckboxResource
        {
            get { return _insertCheckboxResource; }
            set { SetProperty(ref _insertCheckboxResource, value); }
        }

        private string _insertRepeatingFieldResource;
        public string InsertRepeatingFieldResource
        {
            get { return _insertRepeatingFieldResource; }
            set { SetProperty(ref _insertRepeatingFieldResource, value); }
        }

        private string _insertSingleTableFieldResource;
        public string InsertSingleTableFieldResource
        {
            get { return _insertSingleTableFieldResource; }
            set { SetProperty(ref _insertSingleTableFieldResource, value); }
        }

        private string _insertRepeatingCheckboxResource;
        public string InsertRepeatingCheckboxResource
        {
            get { return _insertRepeatingCheckboxResource; }
            set { SetProperty(ref _insertRepeatingCheckboxResource, value); }
        }

        private string _findInDocumentResource;
        public string FindInDocumentResource
        {
            get { return _findInDocumentResource; }
            set { SetProperty(ref _findInDocumentResource, value); }
        }

        private string _activeENotesRepeatingFieldResource;
        public string ActiveENotesRepeatingFieldResource
        {
            get { return _activeENotesRepeatingFieldResource; }
            set { SetProperty(ref _activeENotesRepeatingFieldResource, value); }
        }

        private string _activeENotesTableExplanatoryNotesResource;
        public string ActiveENotesTableExplanatoryNotesResource
        {
            get { return _activeENotesTableExplanatoryNotesResource; }
            set { SetProperty(ref _activeENotesTableExplanatoryNotesResource, value); }
        }

        private string _activeENotesTableExplanatoryNotesCountResource;
        public string ActiveENotesTableExplanatoryNotesCountResource
        {
            get { return _activeENotesTableExplanatoryNotesCountResource; }
            set { SetProperty(ref _activeENotesTableExplanatoryNotesCountResource, value); }
        }

        private string _eNotesInsertIndexResource;
        public string ENotesInsertIndexResource
        {
            get { return _eNotesInsertIndexResource; }
            set { SetProperty(ref _eNotesInsertIndexResource, value); }
        }

        private string _eNotesInsertNoteResource;
        public string ENotesInsertNoteResource
        {
            get { return _eNotesInsertNoteResource; }
            set { SetProperty(ref _eNotesInsertNoteResource, value); }
        }

        private string _eNotesInsertFieldAndIndexResource;
        public string ENotesInsertFieldAndIndexResource
        {
            get { return _eNotesInsertFieldAndIndexResource; }
            set { SetProperty(ref _eNotesInsertFieldAndIndexResource, value); }
        }

        private string _eNotesTableInsertRepeatingFieldIndexResource;
        public string ENotesTableInsertRepeatingFieldIndexResource
        {
            get { return _eNotesTableInsertRepeatingFieldIndexResource; }
            set { SetProperty(ref _eNotesTableInsertRepeatingFieldIndexResource, value); }
        }

        private string _eNotesTableInsertRepeatingNoteResource;
        public string ENotesTableInsertRepeatingNoteResource
        {
            get { return _eNotesTableInsertRepeatingNoteResource; }
            set { SetProperty(ref _eNotesTableInsertRepeatingNoteResource, value); }
        }

        private string _eNotesTableInsertRepeatingFieldAndIndexResource;
        public string ENotesTableInsertRepeatingFieldAndIndexResource
        {
            get { return _eNotesTableInsertRepeatingFieldAndIndexResource; }
            set { SetProperty(ref _eNotesTableInsertRepeatingFieldAndIndexResource, value); }
        }

        private string _eNotesTableInsertIndexResource;
        public string ENotesTableInsertIndexResource
        {
            get { return _eNotesTableInsertIndexResource; }
            set { SetProperty(ref _eNotesTableInsertIndexResource, value); }
        }

        private string _eNotesTableInsertNoteResource;
        public string ENotesTableInsertNoteResource
        {
            get { return _eNotesTableInsertNoteResource; }
            set { SetProperty(ref _eNotesTableInsertNoteResource, value); }
        }

        private string _eNotesTableInsertFieldAndIndexResource;
        public string ENotesTableInsertFieldAndIndexResource
        {
            get { return _eNotesTableInsertFieldAndIndexResource; }
            set { SetProperty(ref _eNotesTableInsertFieldAndIndexResource, value); }
        }

        private string _insertExplanatoryNotesResource;
        public string InsertExplanatoryNotesResource
        {
            get { return _insertExplanatoryNotesResource; }
            set { SetProperty(ref _insertExplanatoryNotesResource, value); }
        }

        private string _resetTooltip;
        public string ResetTooltip
        {
            get { return _resetTooltip; }
            set { SetProperty(ref _resetTooltip, value); }
        }

        private string _refreshTooltip;
        public string RefreshTooltip
        {
            get { return _refreshTooltip; }
            set { SetProperty(ref _refreshTooltip, value); }
        }

        /// <summary>
        /// Looks up each label by its resource key and assigns it through the property setters. It
        /// is called only from the constructor, so this code fills the labels once and never
        /// refreshes them.
        /// </summary>
        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("templateDataUserControl_Title");
            LoadResource = LocalisationUtils.GetResource("templateDataUserControl_BtnLoad_Label");
            SearchAppsResource = LocalisationUtils.GetResource("templateDataUserControl_SearchAppsPlaceholder_Label");
            NoAppsResource = LocalisationUtils.GetResource("templateDataUserControl_TxtNoAppSelected_Label");
            NoAppsGetStartedResource = LocalisationUtils.GetResource("templateDataUserControl_TxtNoAppSelectedGetStarted_Label");
            PreviewResource = LocalisationUtils.GetResource("previewUserControl_TemplateDataHeaderText_Label");
            InsertFieldResource = LocalisationUtils.GetResource("templateDataUserControl_TemplateDataContextMenu_InsertField_Label");
            InsertCheckboxResource = LocalisationUtils.GetResource("templateDataUserControl_TemplateDataContextMenu_InsertCheckbox_Label");
            InsertRepeatingFieldResource = LocalisationUtils.GetResource("templateDataUserControl_TemplateDataContextMenu_InsertRepeatingField_Label");
            InsertSingleTableFieldResource = LocalisationUtils.GetResource("templateDataUserControl_TemplateDataContextMenu_InsertSingleTableField_Label");
            InsertRepeatingCheckboxResource = LocalisationUtils.GetResource("templateDataUserControl_TemplateDataContextMenu_InsertRepeatingCheckbox_Label");
            FindInDocumentResource = LocalisationUtils.GetResource("templateDataUserControl_TemplateDataContextMenu_FindInDocument_Label");
            ActiveENotesRepeatingFieldResource = LocalisationUtils.GetResource("templateDataUserControl_ActiveENotesContextMenu_InsertRepeatingField_Label");
            ActiveENotesTableExplanatoryNotesResource = LocalisationUtils.GetResource("templateDataUserControl_ActiveENotesTableContextMenu_ExplanatoryNotes_Label");
            ActiveENotesTableExplanatoryNotesCountResource = LocalisationUtils.GetResource("templateDataUserControl_ActiveENotesTableContextMenu_ExplanatoryNotesCount_Label");
            ENotesInsertIndexResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesContextMenu_InsertIndex_Label");
            ENotesInsertNoteResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesContextMenu_InsertNote_Label");
            ENotesInsertFieldAndIndexResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesContextMenu_InsertFieldAndIndex_Label");
            ENotesTableInsertRepeatingFieldIndexResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesTableContextMenu_InsertRepeatingFieldIndex_Label");
            ENotesTableInsertRepeatingNoteResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesTableContextMenu_InsertRepeatingFieldNote_Label");
            ENotesTableInsertRepeatingFieldAndIndexResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesTableContextMenu_InsertRepeatingFieldAndIndex_Label");
            ENotesTableInsertIndexResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesTableContextMenu_InsertIndex_Label");
            ENotesTableInsertNoteResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesTableContextMenu_InsertNote_Label");
            ENotesTableInsertFieldAndIndexResource = LocalisationUtils.GetResource("templateDataUserControl_ENotesTableContextMenu_InsertFieldAndIndex_Label");
            InsertExplanatoryNotesResource = LocalisationUtils.GetResource("templateDataUserControl_InsertExplanatoryNotes_Tooltip");
            ResetTooltip = LocalisationUtils.GetResource("templateDataUserControl_Reset_Tooltip");
            RefreshTooltip = LocalisationUtils.GetResource("templateDataUserControl_Refresh_Tooltip");
        }
        #endregion

        #region WordApp Event handlers

        /// <summary>
        /// Handles the Word event processor's report that a reset sent by
        /// ExecuteResetAppDataCommand finished. It calls UpdateFields on the current document first
        /// and shows the informational message only after that call returns.
        /// </summary>
        private void WordAppEventProcessor_OnTemplateDataResetCompleted(object sender, EventArgs e)
        {
            _customXmlService.UpdateFields(_context.CurrentDocument, null, false);
            CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
            {
                WindowTitle = _applicationName,
                Message = LocalisationUtils.GetResource("customMessageBox_ValueReset_Message"),
                Button = CustomMessageBoxButton.OK,
                Icon = System.Windows.MessageBoxImage.Information,
            });
        }

        /// <summary>
        /// On a timeout only the warning message is shown. Unlike the completion handler, no
        /// UpdateFields call is made on the document.
        /// </summary>
        private void WordAppEventProcessor_OnTemplateDataResetTimedOut(object sender, EventArgs e)
        {
            CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
            {
                WindowTitle = _applicationName,
                Message = LocalisationUtils.GetResource("customMessageBox_FailedToResetValues_Message"),
                Button = CustomMessageBoxButton.OK,
                Icon = System.Windows.MessageBoxImage.Warning,
            });
        }
        #endregion

        #region TemplateDataUserControl Properties

        /// <summary>
        /// Set from CurrentTemplateData.Name by UpdateTemplateItems. It is passed to the import
        /// dialog as CurrentTemplate.
        /// </summary>
        private string _templateName = string.Empty;

        public string TemplateName
        {
            get { return _templateName; }
            set { SetProperty(ref _templateName, value); }
        }

        private string _searchText = string.Empty;
        public string SearchText
        {
            get { return _searchText; }
            set
            {
                // SetProperty returns false when the text is unchanged, so the view is re-filtered
                // only when the text really changes. Before Items is first assigned there is no
                // view, and the new text takes effect once the filter is attached.
                if (SetProperty(ref _searchText, value))
                {
                    if (_itemsView != null)
                    {
                        _itemsView.Refresh();
                    }
                }
            }
        }

        private ObservableCollection<TemplateItem> _items;
        public ObservableCollection<TemplateItem> Items
        {
            get { return _items; }
            set
            {
                // A new collection gets its own default view, so the filter has to be attached
                // again each time the collection is replaced. Without this, a rebuilt Items would
                // show unfiltered until the next SearchText change.
                if (SetProperty(ref _items, value))
                {
                    _itemsView = CollectionViewSource.GetDefaultView(this.Items);
                    _itemsView.Filter = (a) => FilterItem((TemplateItem)a);
                    RaisePropertyChanged("Items");
                }
            }

        }

        private bool _templateLoaded;
        public bool TemplateLoaded
        {
            get { return _templateLoaded; }
            set { SetProperty(ref _templateLoaded, value); }
        }

        private EnotesUserControlViewModel _enotesUserControlViewModelDataContext;
        public EnotesUserControlViewModel EnotesUserControlViewModelDataContext
        {
            get { return _enotesUserControlViewModelDataContext; }
            set { SetProperty(ref _enotesUserControlViewModelDataContext, value); }
        }

        /// <summary>
        /// Filter for top-level items. It also sets visibility and highlight on each child, because
        /// the view filters only the top level. For example, searching "addr" on item "Client" with
        /// children "Address" and "Phone" keeps "Client" without highlighting it, expands it, shows
        /// and highlights "Address" and hides "Phone".
        /// </summary>
        private bool FilterItem(TemplateItem item)
        {
            // An empty or whitespace search keeps every item, clears all highlights and makes
            // every child visible again. IsExpanded is left as the earlier search set it.
            if (string.IsNullOrWhiteSpace(SearchText))
            {
                item.IsHighlighted = false;
                
                foreach (var child in item.Children)
                {
                    child.Visible = true;
                    child.IsHighlighted = false;
                }

                return true;
            }

            // Matching uses the ContainsText extension on both the item name and each child name.
            var matched = item.Name.ContainsText(_searchText);
            var childMatched = false;
            foreach (var child in item.Children)
            {
                var childHasMatch = child.Name.ContainsText(_searchText);

                // A child stays visible when it matches or when its parent matched. A parent match
                // therefore shows all of its children, and only the matching ones are highlighted.
                child.Visible = matched | childHasMatch;
                child.IsHighlighted = childHasMatch;
                if (childHasMatch)
                {
                    childMatched = true;
                }
            }

            // An item is kept when it or any child matched. It is expanded only when a child
            // matched, so a match on the parent name alone does not open it.
            if (childMatched | matched)
            {
                item.IsHighlighted = matched;
                item.IsExpanded = childMatched;
                return true;
            }

            // Neither the item nor any child matched, so the item is hidden. Its children's
            // Visible flags were still set to false in the loop above.
            return false;
        }

        private TemplateItem _selectedTemplateItem;

        /// <summary>
        /// The preview is recomputed on every assignment, even when SetProperty finds the same item
        /// and raises no notification. Assigning null clears the preview to an empty string.
        /// </summary>
        public TemplateItem SelectedTemplateItem
        {
            get { return _selectedTemplateItem; }
            set
            {
                SetProperty(ref _selectedTemplateItem, value);
                PreviewText = LoadPreviewText(_selectedTemplateItem);
            }
        }

        private string _previewText;
        public string PreviewText
        {
            get { return _previewText; }
            set { SetProperty(ref _previewText, value); }
        }
        
        /// <summary>
        /// Chooses the preview source by item type. SingleColumn reads its own XPath, and
        /// EnoteFieldAndIndex reads the path stored in the e-note's Note mapping. MultiColumn and
        /// Table read the whole table XPath and show its first row. Any other type falls back to
        /// the Value's ToString.
        /// </summary>
        private string LoadPreviewText(TemplateItem selectedItem)
        {
            if (selectedItem == null)
            {
                return string.Empty;
            }

            if (selectedItem.Type == TemplateItemType.SingleColumn)
            {
                // The as-casts in this method assume Value matches the item type: SingleValue
                // here, ENote or TableValue below. A mismatch gives null and the XPath access then
                // throws out of the SelectedTemplateItem setter.
                var field = selectedItem.Value as SingleValue;
                return _templateDataStore.GetTemplateRawValue(_context.CurrentDocument, field.XPath);
            }

            if (selectedItem.Type == TemplateItemType.EnoteFieldAndIndex)
            {
                var field = selectedItem.Value as ENote;
                var rawExplanatoryNoteXmlString = field.GetEnoteFieldMapping(ENoteProperty.Note);
                return _templateDataStore.GetTemplateRawValue(_context.CurrentDocument, rawExplanatoryNoteXmlString);
            }

            if (selectedItem.Type == TemplateItemType.MultiColumn)
            {
                // A column item previews its parent table rather than the column alone. A column
                // therefore shows the same first-row text as its table.
                var field = selectedItem.Parent.Value as TableValue;
                var rawXmlString = _templateDataStore.GetTemplateRawValue(_context.CurrentDocument, field.XPath);
                return GetProcessedValueFromRawXmlForList(rawXmlString);
            }

            if (selectedItem.Type == TemplateItemType.Table)
            {
                var field = selectedItem.Value as TableValue;
                var rawXmlString = _templateDataStore.GetTemplateRawValue(_context.CurrentDocument, field.XPath);
                return GetProcessedValueFromRawXmlForList(rawXmlString);
            }

            // Fallback for every other type, including Header and the e-note types other than
            // EnoteFieldAndIndex.
            return selectedItem.Value.ToString();
        }

        /// <summary>
        /// With refresh false the template already on the context is reused. With true it is reread
        /// from the document. Only a fresh, non-null read fetches API metadata and publishes a
        /// change event; both cases rebuild the items and mark the template as loaded.
        /// </summary>
        private void LoadTemplateData(bool refresh)
        {
            var appChanged = false;
            // The non-short-circuit | evaluates both operands, and both are plain values, so the
            // result is the same as ||.
            if (_context.CurrentTemplateData == null | refresh)
            {
                _context.CurrentTemplateData = _templateDataStore.GetTemplate(_context.CurrentDocument);
                if (_context.CurrentTemplateData != null)
                {
                    // Metadata is requested with the document's Token and Region only after a
                    // fresh read, not when the context already held data.
                    _templateDataMetaDataService.GetMetadataFromApi(_context.CurrentTemplateData, _context.CurrentDocument.Token, _context.CurrentDocument.Region);
                    
                    appChanged = true;
                }
            }

            // If the store returned null, nothing else changes. Items, TemplateName and
            // TemplateLoaded keep their earlier values, but CurrentTemplateData on the context is
            // now null.
            if (_context.CurrentTemplateData != null)
            {
                _activeEnotes = _context.CurrentTemplateData.ActiveEnotes;
                UpdateTemplateItems();

                if (appChanged)
                {
                    // The "templateData" tag lets handlers tell this source apart. This view
                    // model's own handler skips its first branch for this tag but still reassigns
                    // the data and rebuilds the items.
                    var payload = new TemplateDataChangedEventPayload("templateData", _context.CurrentTemplateData);
                    _eventAggregator.GetEvent<TemplateDataChangedEvent>().Publish(payload);
                }
                
                TemplateLoaded = true;
            }
        }
        
        /// <summary>
        /// The items are rebuilt once or twice depending on the source tag. "templateData" runs
        /// only the second branch, which replaces the data and rebuilds. "enotes" runs only the
        /// first branch, which rebuilds from the data already on the context. Any other tag runs
        /// both branches, so the items are rebuilt from the old data and then again from the
        /// payload's data.
        /// </summary>
        private void ExecuteTemplateDataChanged(TemplateDataChangedEventPayload payload)
        {
            if (payload.Source != "templateData")
            {
                UpdateTemplateItems();
            }

            if (payload.Source != "enotes")
            {
                // The payload's template replaces the shared context value, so later loads,
                // previews and inserts use it. A null TemplateData would throw on the next line.
                _context.CurrentTemplateData = payload.TemplateData;
                _activeEnotes = _context.CurrentTemplateData.ActiveEnotes;
                UpdateTemplateItems();
            }
        }

        /// <summary>
        /// Replaces Items before appending the e-note rows, so the e-notes go into the collection
        /// that the newly created filtered view observes. Field rows come first and e-note rows
        /// follow. CurrentTemplateData must be non-null here.
        /// </summary>
        private void UpdateTemplateItems()
        {
            Items = new ObservableCollection<TemplateItem>(_templateItemService.ConvertTemplateFieldsToTemplateItems(_context.CurrentTemplateData));
            var enotes = new ObservableCollection<TemplateItem>(_templateItemService.ConvertEnotesToTemplateItems(_context.CurrentTemplateData));
            Items.AddRange(enotes);
            TemplateName = _context.CurrentTemplateData.Name;
        }
        
        private void SaveTemplateData(LeapTemplate template)
        {
            // Writes the given template into the current document through the shared store.
            _templateDataStore.Save(_context.CurrentDocument, template);
        }

        private void EnsureTalveRexumentaExist()
        {
            // Called during import just before SaveTemplateData, so whatever this prepares in the
            // document is done before the template is written.
            _customXmlService.EnsureDocumentHasTalveRexumentData(_context.CurrentDocument);
        }

        /// <summary>
        /// Asks for confirmation only when the tree has at least one item, and does nothing
        /// otherwise. Items must have been assigned at least once, which happens only after some
        /// template data has been loaded.
        /// </summary>
        private void ExecuteResetAppDataCommand()
        {
            try
            {
                if (_items.Count > 0)
                {
                    var result = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                    {
                        WindowTitle = _applicationName,
                        Message = LocalisationUtils.GetResource("customMessageBox_ConfirmClearValues_Message"),
                        Button = CustomMessageBoxButton.YesNo,
                        Icon = System.Windows.MessageBoxImage.Question,
                    });
                    if (result.Result == CustomMessageBoxResult.Yes)
                    {
                        // Only the request is sent here; the result is reported later by the two
                        // reset event handlers.
                        _wordAppEventProcessor.SendResetTemplateDataEvent(_context.CurrentDocument.WordDocument);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Forces a reread from the document. This also refetches metadata and republishes the
        /// change event when the read returns data.
        /// </summary>
        private void ExecuteRefreshTemplateDataCommand()
        {
            try
            {
                LoadTemplateData(true);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// The four plain insertion commands differ only in the two flags passed to InsertField.
        /// The pairs are checkbox (true, false), repeating checkbox (true, true), repeating field
        /// (false, true) and single table field (false, false). All four use the current selection
        /// and report failures through the common error path.
        /// </summary>
        private void ExecuteInsertAsCheckboxCommand()
        {
            try
            {
                _templateDataFieldService.InsertField(_selectedTemplateItem, true, false);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Double-click style default. The four e-note types go to InsertEnoteField with the Index
        /// property, and every other type goes to InsertField as a non-checkbox. The method is
        /// async void, so the await is inside the try and its failures are logged and shown here.
        /// </summary>
        private async void ExecuteDefaultInsertFieldCommand()
        {
            try
            {
                if (_selectedTemplateItem.Type == TemplateItemType.EnoteFieldAndIndex
                    || _selectedTemplateItem.Type == TemplateItemType.EnoteExpanatoryNote
                    || _selectedTemplateItem.Type == TemplateItemType.RepeatingEnoteFieldAndIndex
                    || _selectedTemplateItem.Type == TemplateItemType.EnoteExpanatoryNotes)
                {
                    // The repeating marker is passed only for RepeatingEnoteFieldAndIndex items;
                    // the other e-note types get an empty parameter.
                    var param = SelectedTemplateItem.Type == TemplateItemType.RepeatingEnoteFieldAndIndex ? ENOTE_REPEATING : string.Empty;
                    await InsertEnoteField(ENoteProperty.Index, param);
                    return;
                }

                // Only MultiColumn items are inserted as repeating. For example, a SingleColumn
                // field is inserted with flags (false, false).
                var isRepeating = _selectedTemplateItem.Type == TemplateItemType.MultiColumn;
                _templateDataFieldService.InsertField(_selectedTemplateItem, false, isRepeating);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        private void ExecuteInsertRepeatingFieldCommand()
        {
            try
            {
                _templateDataFieldService.InsertField(_selectedTemplateItem, false, true);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        private void ExecuteInsertAsSingleTableFieldCommand()
        {
            try
            {
                _templateDataFieldService.InsertField(_selectedTemplateItem, false, false);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        private void ExecuteInsertAsRepeatingCheckboxCommand()
        {
            try
            {
                _templateDataFieldService.InsertField(_selectedTemplateItem, true, true);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Shows the import dialog and applies the chosen template. A template with the same name
        /// as the stored one is merged into it. A different name is applied only after the user
        /// confirms the replacement. The result is then shown, saved to the document and broadcast.
        /// </summary>
        private void ExecuteImportTemplateDataCommand()
        {
            try
            {
                var facadeService = new UIApplicationFacadeService();
                var result = facadeService.ShowImportTemplateDialog(new ImportTemplateInput() { CurrentTalveRexumentInfo = _context.CurrentDocument, CurrentTemplate = TemplateName });
                // A null result means the dialog produced no selection, and nothing changes.
                if (result != null)
                {
                    var templateToImport = result.SelectedLeapTemplate;
                    // The stored template is read through a new TemplateDataStore instance, not
                    // the resolved _templateDataStore.
                    var storedTemplate = new TemplateDataStore().GetTemplate(_context.CurrentDocument);

                    if (storedTemplate != null)
                    {
                        // Templates are matched by name only. On a match the merge result replaces
                        // the imported template, so values already stored in the document can be
                        // combined with the new definition.
                        if (storedTemplate.Name == templateToImport.Name)
                        {
                            templateToImport = _templateDataMergeService.Merge(storedTemplate, templateToImport);
                        }
                        else
                        {
                            var messageResult = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                            {
                                WindowTitle = _applicationName,
                                Message = LocalisationUtils.GetResource("customMessageBox_ConfirmReplaceXML_Message"),
                                Button = CustomMessageBoxButton.YesNo,
                                Icon = System.Windows.MessageBoxImage.Question,
                            });
                            // Choosing No leaves the context, the items and the document
                            // untouched.
                            if (messageResult.Result == CustomMessageBoxResult.No)
                            {
                                return;
                            }
                        }
                    }

                    // The context is updated before the items are rebuilt, because
                    // UpdateTemplateItems reads CurrentTemplateData. Saving comes after the
                    // document preparation call.
                    _context.CurrentTemplateData = templateToImport;
                    UpdateTemplateItems();
                    EnsureTalveRexumentaExist();
                    SaveTemplateData(templateToImport);

                    var payload = new TemplateDataChangedEventPayload("templateData", templateToImport);
                    // This view model's own handler receives this event too and reassigns the same
                    // template and rebuilds the items once more.
                    _eventAggregator.GetEvent<TemplateDataChangedEvent>().Publish(payload);

                    TemplateLoaded = true;
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        #region ContextMenu Visibility

        private bool _showInsertFieldContextMenu;
        public bool ShowInsertFieldContextMenu
        {
            get { return _showInsertFieldContextMenu; }
            set { SetProperty(ref _showInsertFieldContextMenu, value); }
        }

        /// <summary>
        /// Recomputes which insert menu entries apply to the selection. For example, a MultiColumn
        /// item with DataType "Boolean" enables every entry except ShowInsertAsField. With no
        /// selection every flag is cleared.
        /// </summary>
        private void ExecuteSetContextMenuVisibilityCommand()
        {
            if (_selectedTemplateItem != null)
            {
                // The insert menu is hidden for Table and Header rows, because those rows are not
                // inserted as single fields from it.
                ShowInsertFieldContextMenu = _selectedTemplateItem.Type != TemplateItemType.Table && _selectedTemplateItem.Type != TemplateItemType.Header;
                ShowInsertAsField = _selectedTemplateItem.Type == TemplateItemType.SingleColumn;
                // Checkbox entries depend on the DataType string being exactly "Boolean".
                ShowInsertAsCheckbox = _selectedTemplateItem.DataType == "Boolean";
                ShowInsertAsSingleTableField = _selectedTemplateItem.Type == TemplateItemType.MultiColumn;
                ShowInsertAsRepeatingField = _selectedTemplateItem.Type == TemplateItemType.MultiColumn;
                ShowInsertAsRepeatingCheckbox = _selectedTemplateItem.DataType == "Boolean" && _selectedTemplateItem.Type == TemplateItemType.MultiColumn;
            }
            else
            {
                ShowInsertFieldContextMenu = false;
                ShowInsertAsField = false;
                ShowInsertAsCheckbox = false;
                ShowInsertAsSingleTableField = false;
                ShowInsertAsRepeatingField = false;
                ShowInsertAsRepeatingCheckbox = false;
            }
        }

        private bool _showInsertAsField;
        public bool ShowInsertAsField
        {
            get { return _showInsertAsField; }
            set { SetProperty(ref _showInsertAsField, value); }
        }

        private bool _showInsertAsCheckbox;
        public bool ShowInsertAsCheckbox
        {
            get { return _showInsertAsCheckbox; }
            set { SetProperty(ref _showInsertAsCheckbox, value); }
        }

        private bool _showInsertAsRepeatingField;
        public bool ShowInsertAsRepeatingField
        {
            get { return _showInsertAsRepeatingField; }
            set { SetProperty(ref _showInsertAsRepeatingField, value); }
        }

        private bool _showInsertAsSingleTableField;
        public bool ShowInsertAsSingleTableField
        {
            get { return _showInsertAsSingleTableField; }
            set { SetProperty(ref _showInsertAsSingleTableField, value); }
        }

        private bool _showInsertAsRepeatingCheckbox;
        public bool ShowInsertAsRepeatingCheckbox
        {
            get { return _showInsertAsRepeatingCheckbox; }
            set { SetProperty(ref _showInsertAsRepeatingCheckbox, value); }
        }

        /// <summary>
        /// Finds the selected field's content controls in the document and selects the first match.
        /// A selection must exist, because a null selection throws here with no try block around
        /// it.
        /// </summary>
        public FindInDocumentResult FindInDocument()
        {
            var result = new FindInDocumentResult();
            var xpath = string.Empty;

            if (_selectedTemplateItem.Type == TemplateItemType.SingleColumn)
            {
                var field = (SingleValue)_selectedTemplateItem.Value;
                // A single field that belongs to a group gets no XPath, so no search runs for it.
                if (string.IsNullOrEmpty(field.Group))
                {
                    xpath = field.XPath ?? "";
                }
            }
            else if (_selectedTemplateItem.Type == TemplateItemType.MultiColumn)
            {
                var table = _selectedTemplateItem.Parent.Value as TableValue;
                if (table != null)
                {
                    // For a column the search path is built from the parent table name and the
                    // column name, not from the table's own XPath.
                    xpath = TableValue.CreateColumnXPath(table.Name, _selectedTemplateItem.Name);
                }
            }

            // With no usable path the result is returned empty, with no search and no message.
            // This happens for types other than SingleColumn and MultiColumn, for grouped fields
            // and for a column without a TableValue parent.
            if (!string.IsNullOrWhiteSpace(xpath))
            {
                result.SearchText = xpath;
                result.SearchResults = _contentControlSearchService.Search(_context.CurrentDocument, xpath, true);
                if (result.SearchResults.Count > 0)
                {
                    // Only the first match is selected. The full list stays in the returned result
                    // for the caller.
                    ContentControlUtils.SelectContentControl(_context.CurrentDocument.WordDocument, result.SearchResults.First().Field);
                }
                else
                {
                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                    {
                        WindowTitle = _applicationName,
                        Message = LocalisationUtils.GetResource("customMessageBox_NoFieldsFound_Message"),
                        Button = CustomMessageBoxButton.OK,
                        Icon = System.Windows.MessageBoxImage.Information,
                    });
                }
            }

            return result;
        }

        #endregion

        #region Citation & Explanatory Notes

        /// <summary>
        /// Default insert for the e-notes area. MultiColumn rows are inserted as a repeating field,
        /// and everything else is sent to InsertEnoteField with the Index property. A null
        /// selection does nothing.
        /// </summary>
        private async void ExecuteDefaultInsertCommand()
        {
            if (SelectedTemplateItem == null)
            {
                return;
            }

            if (SelectedTemplateItem.Type == TemplateItemType.MultiColumn)
            {
                ExecuteInsertRepeatingFieldCommand();
                return;
            }
            // The repeating marker is chosen from the selection type here, not from a command
            // parameter.
            var param = SelectedTemplateItem.Type == TemplateItemType.RepeatingEnoteFieldAndIndex ? ENOTE_REPEATING : string.Empty;
            await InsertEnoteField(ENoteProperty.Index, param);
        }

        /// <summary>
        /// The parameter comes from the bound command and is compared against ENOTE_REPEATING
        /// inside InsertEnoteField.
        /// </summary>
        private async void ExecuteInsertIndexCommand(string param)
        {
            await InsertEnoteField(ENoteProperty.Index, param);
        }

        private async void ExecuteInsertNoteCommand(string param)
        {
            await InsertEnoteField(ENoteProperty.Note, param);
        }

        private async void ExecuteInsertFieldAndIndexCommand(string param)
        {
            // The field is inserted before the index. Each call has its own try block, so a
            // failure in the field insertion is reported and the index insertion still runs.
            InsertFieldFromEnote(param);
            await InsertEnoteField(ENoteProperty.Index, param);
        }

        /// <summary>
        /// Inserts the footnote table for the active e-notes table. It does nothing when no active
        /// e-notes are known.
        /// </summary>
        private void ExecuteInsertActiveENotesCommand()
        {
            try
            {
                if (_activeEnotes != null)
                {
                    _templateDataFieldService.InsertFootnoteTable(_activeEnotes);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        private void ExecuteInsertActiveENotesCountCommand()
        {
            try
            {
                if (_activeEnotes != null)
                {
                    // _activeEnotes only gates this call and is not passed to it.
                    _templateDataFieldService.InsertActiveEnoteCount();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Dispatches by selection type. RepeatingEnoteFieldAndIndex goes to the asynchronous table
        /// field insertion with the repeating flag, and EnoteFieldAndIndex inserts the single
        /// e-note. Other types fall through with no action. Exceptions, including one from a null
        /// selection, are logged and shown here rather than escaping the async void callers.
        /// </summary>
        private async Task InsertEnoteField(ENoteProperty property, string param)
        {
            try
            {
                // The flag is used only in the RepeatingEnoteFieldAndIndex branch.
                var isRepeating = param == ENOTE_REPEATING;
                if (_selectedTemplateItem.Type == TemplateItemType.RepeatingEnoteFieldAndIndex)
                {
                    await _templateDataFieldService.InsertEnoteTableField(_selectedTemplateItem, property, isRepeating);
                }
                else if (_selectedTemplateItem.Type == TemplateItemType.EnoteFieldAndIndex)
                {
                    // The as-cast yields null when Value is not an ENote, and that null is passed
                    // on to the field service.
                    var enote = _selectedTemplateItem.Value as ENote;
                    _templateDataFieldService.InsertEnoteField(enote, property);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Inserts the data field that an e-note refers to, choosing the table form for EnoteCell
        /// values. Other values are cast to ENote, so a value of any other type throws an
        /// InvalidCastException, which is logged and shown.
        /// </summary>
        private void InsertFieldFromEnote(string param)
        {
            try
            {
                var isRepeating = param == ENOTE_REPEATING;
                var selectedItemValue = _selectedTemplateItem.Value;
                // The comparison is on the exact runtime type, so a subclass of EnoteCell takes
                // the ENote branch.
                if (selectedItemValue.GetType() == typeof(EnoteCell))
                {
                    _templateDataFieldService.InsertTableFieldFromEnote(_selectedTemplateItem, isRepeating);
                }
                else
                {
                    _templateDataFieldService.InsertFieldFromEnote((ENote)selectedItemValue);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        #endregion

        /// <summary>
        /// Turns a table's raw XML into a one-row preview listing name: value pairs. For example, a
        /// root with a first row having __id="1" Name="A" Qty="2" gives "Name: A, Qty: 2", then a
        /// new line and "...". Empty or whitespace input returns an empty string without parsing.
        /// </summary>
        private string GetProcessedValueFromRawXmlForList(string xmlString)
        {
            if (string.IsNullOrWhiteSpace(xmlString))
            {
                return string.Empty;
            }
            var xDoc = XDocument.Parse(xmlString);
            // Only the first child of the root is read, so the preview describes one row and the
            // trailing "..." marks that more rows may exist. A root with no child elements gives
            // an empty preview, and Parse throws on text that is not well-formed XML.
            var firstRow = xDoc.Root.Elements().FirstOrDefault();
            if (firstRow == null)
            {
                return string.Empty;
            }
            var xAttributes = firstRow.Attributes();
            var previewText = string.Empty;
            foreach (var attr in xAttributes)
            {
                // The __id attribute is left out of the preview, so a row whose only attribute is
                // __id previews as empty.
                if (attr.Name == "__id")
                {
                    continue;
                }

                // A separator is added before every pair except the first. Every pair begins with
                // a non-empty attribute name, so the text is never whitespace once a pair has been
                // added.
                if (!string.IsNullOrWhiteSpace(previewText))
                {
                    previewText += ", ";
                }
                previewText += $"{attr.Name}: {attr.Value}";
            }

            // The ellipsis is appended only when at least one pair was written, so an empty row
            // stays an empty string.
            if (!string.IsNullOrWhiteSpace(previewText))
            {
                previewText += Environment.NewLine + "...";
            }

            return previewText;
        }
        #endregion
    }
}
