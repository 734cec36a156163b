/*
 * Loads the current document's template data, turns it into TemplateItems for the enotes tree,
 * filters them by search text, and inserts enote fields, indexes, notes and tables into the
 * document through the field service. Template data lives on the shared ITemplateDataInput
 * context; a load that fetches fresh data publishes TemplateDataChangedEvent with source "enotes",
 * and events from other sources replace the context's data and rebuild the items here. Insert
 * commands act on SelectedTemplateItem, which the tree sets, and they report failures by logging
 * and showing an error dialog instead of throwing. The view runs SetContextMenuVisibilityCommand
 * before it reads the menu flags.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Data;
using ElriZa.Content;
using ElriZa.Content.Enotes;
using ElriZa.Content.Repository;
using ElriZa.Robin.InsertFieldsPane;
using ElriZa.Robin.TemplateData.Models;
using ElriZa.Robin.TemplateData.Services;
using ElriZa.Robin.Utility;
using ElriZa.Services;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ElriZa.Templates.AppData;
using Microsoft.Extensions.Caching.Memory;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.Enotes
{
    using System;
    using System.Linq;
    using ElriZa.Robin.TemplateData;

    public class EnotesUserControlViewModel : BindableBase
    {
        #region private members

        private readonly ILogger _logger;
        /// <summary>
        /// Holds the current document and its template data; LoadEnotes and the change handler both
        /// overwrite CurrentTemplateData.
        /// </summary>
        private readonly ITemplateDataInput _context;
        private readonly IEventAggregator _eventAggregator;
        private readonly ITemplateDataMetadataService _templateDataMetaDataService;

        private readonly string _applicationName;
        private readonly ITemplateDataStore _templateDataStore;
        private readonly ITemplateItemService _templateItemService;
        private readonly ITemplateDataFieldService _templateDataFieldService;

        /// <summary>
        /// Default view over Items; it is recreated whenever Items is replaced and is null until
        /// the first assignment, which is why SearchText refreshes it with a null check.
        /// </summary>
        private ICollectionView _itemsView;
        private string _templateName;
        private string _searchText;
        private ObservableCollection<TemplateItem> _items;
        private TemplateItem _selectedTemplateItem;
        /// <summary>
        /// ActiveEnotes of the current template data; the two active-enote insert commands do
        /// nothing while this is null.
        /// </summary>
        private TableValue _activeEnotes;
        #endregion

        #region delegate commands

        public DelegateCommand DefaultInsertCommand { get; private set; }
        public DelegateCommand<string> InsertIndexCommand { get; private set; }
        public DelegateCommand<string> InsertNoteCommand { get; private set; }
        public DelegateCommand<string> InsertFieldAndIndexCommand { get; private set; }
        public DelegateCommand InsertActiveENotesTableCommand { get; private set; }
        public DelegateCommand InsertActiveENotesCountCommand { get; private set; }
        public DelegateCommand RefreshEnotesCommand { get; private set; }
        public DelegateCommand SetContextMenuVisibilityCommand { get; private set; }

        #endregion

        #region public members
        public EnotesUserControlViewModel(ITemplateDataInput context, IEventAggregator eventAggregator, ITemplateDataMetadataService templateDataMetaDataService)
        {
            
            _templateName = string.Empty;
            _searchText = string.Empty;

            _items = new ObservableCollection<TemplateItem>();

            _logger = LoggerFactory.Create<EnotesUserControlViewModel>();
            _context = context;
            _eventAggregator = eventAggregator;
            _templateDataMetaDataService = templateDataMetaDataService;

            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;
            _templateDataStore = ServiceLocator.Resolve<ITemplateDataStore>();
            _templateItemService = new TemplateItemService();

            // Bound to the document the context holds at construction and not rebuilt afterwards.
            _templateDataFieldService = new TemplateDataFieldService(_context.CurrentDocument);

            DefaultInsertCommand = new DelegateCommand(ExecuteDefaultInsertCommand);
            InsertIndexCommand = new DelegateCommand<string>(ExecuteInsertIndexCommand);
            InsertNoteCommand = new DelegateCommand<string>(ExecuteInsertNoteCommand);
            InsertFieldAndIndexCommand = new DelegateCommand<string>(ExecuteInsertFieldAndIndexCommand);
            InsertActiveENotesTableCommand = new DelegateCommand(ExecuteInsertActiveENotesCommand);
            InsertActiveENotesCountCommand = new DelegateCommand(ExecuteInsertActiveENotesCountCommand);
            RefreshEnotesCommand = new DelegateCommand(ExecuteRefreshEnotesCommand);
            SetContextMenuVisibilityCommand = new DelegateCommand(ExecuteSetContextMenuVisibilityCommand);

            // Subscribed before the first load, so the event that load publishes also comes back
            // here, where its "enotes" source makes the handler skip it.
            _eventAggregator.GetEvent<TemplateDataChangedEvent>().Subscribe(ExecuteTemplateDataChanged);

            // false reuses template data already on the context and reads from the store only when
            // there is none.
            LoadEnotes(false);
        }

        public string TemplateName
        {
            get => _templateName;
            set => SetProperty(ref _templateName, value);
        }

        public string SearchText
        {
            get => _searchText;
            set
            {
                // The filter runs again only when the text actually changed.
                if (SetProperty(ref _searchText, value))
                {
                    _itemsView?.Refresh();
                }
            }
        }

        public ObservableCollection<TemplateItem> Items
        {
            get => _items;
            set
            {
                if (SetProperty(ref _items, value))
                {
                    // Each new collection needs its own default view, and the filter is attached
                    // again because it belongs to the view, not the collection.
                    _itemsView = CollectionViewSource.GetDefaultView(Items);

                    _itemsView.Filter = a => FilterItem((TemplateItem)a);

                    RaisePropertyChanged("Items");                    
                }
            }
        }

        public TemplateItem SelectedTemplateItem
        {
            get => _selectedTemplateItem;
            set
            {
                SetProperty(ref _selectedTemplateItem, value);
            }
        }

        /// <summary>
        /// refresh true forces a fresh read from the store; otherwise existing data is reused. Only
        /// a read that returns data calls the metadata API and publishes the change event, so a
        /// rebuild from data already held stays silent. If the store returns null,
        /// CurrentTemplateData becomes null while Items and _activeEnotes keep their earlier
        /// values.
        /// </summary>
        private void LoadEnotes(bool refresh)
        {
            var enotesUpdated = false;
            if (_context.CurrentTemplateData == null || refresh)
            {
                _context.CurrentTemplateData = _templateDataStore.GetTemplate(_context.CurrentDocument);

                if (_context.CurrentTemplateData != null)
                {
                    // Runs before the items are built and before the event is published, using the
                    // document's token and region.
                    _templateDataMetaDataService.GetMetadataFromApi(_context.CurrentTemplateData, _context.CurrentDocument.Token, _context.CurrentDocument.Region);
                    enotesUpdated = true;
                }
            }

            if (_context.CurrentTemplateData != null)
            {
                _activeEnotes = _context.CurrentTemplateData.ActiveEnotes;
                
                UpdateTemplateItems();
                
                if (enotesUpdated)
                {
                    // The "enotes" source tag lets this class's own handler skip the payload it
                    // published.
                    var eventPayload = new TemplateDataChangedEventPayload("enotes", _context.CurrentTemplateData);
                    _eventAggregator.GetEvent<TemplateDataChangedEvent>().Publish(eventPayload);
                }
            }
        }

        private void UpdateTemplateItems()
        {
            // Assigning through Items rebuilds the filtered view; callers must ensure
            // CurrentTemplateData is not null.
            Items = new ObservableCollection<TemplateItem>(_templateItemService.ConvertEnotesToTemplateItems(_context.CurrentTemplateData));
            TemplateName = _context.CurrentTemplateData.Name;
        }

        private void ExecuteRefreshEnotesCommand()
        {
            LoadEnotes(true);
        }

        /// <summary>
        /// A payload from any other source replaces the context's data and rebuilds the items
        /// without calling the metadata API; payload.TemplateData must not be null, since
        /// ActiveEnotes is read from it directly.
        /// </summary>
        private void ExecuteTemplateDataChanged(TemplateDataChangedEventPayload payload)
        {
            if (payload.Source != "enotes")
            {
                _context.CurrentTemplateData = payload.TemplateData;
                _activeEnotes = _context.CurrentTemplateData.ActiveEnotes;
                UpdateTemplateItems();
            }
        }

        private void ExecuteInsertActiveENotesCommand()
        {
            try
            {
                if (_activeEnotes != null)
                {
                    // Inserts the active enotes as a footnote table.
                    _templateDataFieldService.InsertFootnoteTable(_activeEnotes);
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and then shown in an error dialog, so no exception leaves
                // the command.
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Docuvia");
            }

        }

        private void ExecuteInsertActiveENotesCountCommand()
        {
            try
            {
                // The null check only gates the call; the count insert itself takes no argument.
                if (_activeEnotes != null)
                {
                    _templateDataFieldService.InsertActiveEnoteCount();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Docuvia");
            }
        }

        /// <summary>
        /// TableData items go to the repeating field insert, TableCell items insert an index with
        /// param "isRepeating", and other items insert a plain index. Exceptions cannot escape this
        /// async void handler because InsertEnoteField catches its own.
        /// </summary>
        private async void ExecuteDefaultInsertCommand()
        {
            if (SelectedTemplateItem == null)
            {
                return;
            }

            if (SelectedTemplateItem.Type == TemplateItemType.TableData)
            {
                ExecuteInsertRepeatingFieldCommand();
            }
            else
            {
                var repeating = SelectedTemplateItem.Type == TemplateItemType.TableCell
                                        ? "isRepeating"
                                        : string.Empty;
                await InsertEnoteField(ENoteProperty.Index, repeating);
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
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Docuvia");
            }
        }

        private async void ExecuteInsertIndexCommand(string param)
        {
            await InsertEnoteField(ENoteProperty.Index, param);
        }

        private async void ExecuteInsertNoteCommand(string param)
        {
            await InsertEnoteField(ENoteProperty.Note, param);
        }

        /// <summary>
        /// The field insert runs first and synchronously; each step catches its own errors, so a
        /// failed field insert still lets the index insert run.
        /// </summary>
        private async void ExecuteInsertFieldAndIndexCommand(string param)
        {
            InsertFieldFromEnote(param);
            await InsertEnoteField(ENoteProperty.Index, param);
        }

        private async Task InsertEnoteField(ENoteProperty property, string param)
        {
            try
            {
                // Only the exact string "isRepeating" turns repeating on; any other value,
                // including null or empty, means false.
                var isRepeating = param == "isRepeating";
                // TableCell items await the table insert, CustomField items cast Value to ENote,
                // and any other type inserts nothing. A null selection throws here and ends in the
                // error dialog.
                if (_selectedTemplateItem.Type == TemplateItemType.TableCell)
                {
                    await _templateDataFieldService.InsertEnoteTableField(_selectedTemplateItem, property, isRepeating);
                }
                else if (_selectedTemplateItem.Type == TemplateItemType.CustomField)
                {
                    var currentEnote = _selectedTemplateItem.Value as ENote;
                    _templateDataFieldService.InsertEnoteField(currentEnote, property);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Docuvia");
            }
        }

        private void InsertFieldFromEnote(string param)
        {
            try
            {
                var isRepeating = param == "isRepeating";
                var itemValue = _selectedTemplateItem.Value;
                // Matches the exact runtime type, so only an EnoteCell itself goes to the table
                // insert; any other value is cast to ENote, and a value of another type, or a null
                // one, throws and ends in the error dialog.
                if (itemValue.GetType() == typeof(EnoteCell))
                {
                    _templateDataFieldService.InsertTableFieldFromEnote(_selectedTemplateItem, isRepeating);
                }
                else
                {
                    var enote = (ENote)itemValue;
                    _templateDataFieldService.InsertFieldFromEnote(enote);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Docuvia");
            }
        }

        /// <summary>
        /// Sets display flags on the item and its direct children as it decides visibility, so
        /// refreshing the view also updates highlights. A blank search shows everything and clears
        /// highlights. Otherwise an item stays if its own name or any child's name contains the
        /// text. Example: searching "rate" with parent "Notes" and children "Tax rate" and "Date"
        /// keeps the parent expanded but not highlighted, shows and highlights "Tax rate", and
        /// hides "Date".
        /// </summary>
        private bool FilterItem(TemplateItem item)
        {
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

            var parentMatch = item.Name.ContainsText(_searchText);

            var childFound = false;
            foreach (var child in item.Children)
            {
                var childMatch = child.Name.ContainsText(_searchText);

                child.Visible = parentMatch || childMatch;
                child.IsHighlighted = childMatch;
                if (childMatch)
                {
                    childFound = true;
                }
            }

            if (childFound || parentMatch)
            {
                item.IsHighlighted = parentMatch;
                // IsExpanded is set only here, so clearing the search leaves items expanded as
                // they were.
                item.IsExpanded = childFound;

                return true;
            }

            return false;
        }
        private bool _showInsertFieldContextMenu;
        public bool ShowInsertFieldContextMenu
        {
            get => _showInsertFieldContextMenu;
            set => SetProperty(ref _showInsertFieldContextMenu, value);
        }

        /// <summary>
        /// The insert menu shows for every type except EnoteTable and CalcField; the
        /// field-and-index options show only for CustomField or TableCell items that are not
        /// flagged IsMatterField. Example: a TableCell item with IsMatterField false shows the menu
        /// and the table-column option, but not the plain field-and-index option. With no selection
        /// all three flags are false.
        /// </summary>
        private void ExecuteSetContextMenuVisibilityCommand()
        {
            if (_selectedTemplateItem != null)
            {
                ShowInsertFieldContextMenu = (_selectedTemplateItem.Type != TemplateItemType.EnoteTable
                    && _selectedTemplateItem.Type != TemplateItemType.CalcField);

                var showInsertFieldAndIndex = _selectedTemplateItem.Type == TemplateItemType.CustomField;
                ShowInsertFieldAndIndex = showInsertFieldAndIndex && !_selectedTemplateItem.IsMatterField;

                var showEnoteTableColumnInsertFieldAndIndex = _selectedTemplateItem.Type == TemplateItemType.TableCell;
                ShowEnoteTableColumnInsertFieldAndIndex = showEnoteTableColumnInsertFieldAndIndex && !_selectedTemplateItem.IsMatterField;
            }
            else
            {
                ShowInsertFieldContextMenu = false;
                ShowInsertFieldAndIndex = false;
                ShowEnoteTableColumnInsertFieldAndIndex = false;
            }
        }

        private bool _showInsertFieldAndIndex;
        public bool ShowInsertFieldAndIndex
        {
            get => _showInsertFieldAndIndex;
            set => SetProperty(ref _showInsertFieldAndIndex, value);
        }

        private bool _showEnoteTableColumnInsertFieldAndIndex;
        public bool ShowEnoteTableColumnInsertFieldAndIndex
        {
            get => _showEnoteTableColumnInsertFieldAndIndex;
            set => SetProperty(ref _showEnoteTableColumnInsertFieldAndIndex, value);
        }

        #endregion
    }
}
