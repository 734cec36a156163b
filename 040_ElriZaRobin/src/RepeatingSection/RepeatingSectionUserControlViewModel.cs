/*
 * Inserts repeating-section table fields into the current document from one of five source kinds:
 * matter tables, array fields of a chosen matter table, multiple-answer questions, array-returning
 * calculations and template data tables. The constructor builds services bound to the current
 * document and subscribes to template data changes. Init then fills the source list, the matter
 * table tree and the labels, and only after that are the commands created. Picking a source loads
 * one tree, selecting a node fills the preview, and every insert path builds a TableFieldInfo and
 * passes it to InsertTableField. Property schemas are kept in a repository stored in the document,
 * and are matched again by mapping type and field id whenever a tree is rebuilt.
 */
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.LeapEventsService;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.FieldInfoList;
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Robin.InsertFieldsPane;
using ElriZa.Robin.Utility;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.FixFieldBindings;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using ElriZa.Templates;
using ElriZa.Templates.AppData;
using Newtonsoft.Json.Linq;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using Prism.Regions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using AlbeRel = ElriZa.Robin.Common.FieldInfoList.AlbeRel;
using System.Windows.Controls;
using System.Xml.Linq;

namespace ElriZa.Robin.RepeatingSection
{
    public partial class RepeatingSectionUserControlViewModel : BindableBase
    {
        #region Private Properties
        private readonly ILogger _logger;
        /// <summary>
        /// Shared input holding the current document and its template data. LoadWordAppData and
        /// ExecuteTemplateDataChanged both write CurrentTemplateData on it, so other panes using
        /// the same input see the change.
        /// </summary>
        private readonly TemplateData.ITemplateDataInput _context;
        private readonly IEventAggregator _eventAggregator;
        private readonly ILeapFunctionService _leapFunctionService;
        private readonly ILeapAskService _leapAskService;
        /// <summary>
        /// Holds property schemas in the document's own data store, so saved properties come back
        /// when the same field's tree is rebuilt. It is read by LoadCalculations and
        /// LoadCalculatedFields and written by ExecuteSaveFieldProperties.
        /// </summary>
        private readonly IRepository<SytaRen> _schemaRepository;
        /// <summary>
        /// Table service picked once in the constructor by the document's UseRenraRiaServices flag.
        /// It is used only to list the tables for the Field source.
        /// </summary>
        private readonly IZendaLioervice _zendaLioervice;

        private readonly ITemplateDataMetadataService _templateDataMetaDataService;
        private readonly ITemplateDataStore _templateDataStore;

        private readonly IContentControlSearchService _contentControlSearchService;
        /// <summary>
        /// Title of the message box shown when Find in Document finds no match.
        /// </summary>
        private readonly string _applicationName;
        private bool _ShowDataTypeInPreview;
        /// <summary>
        /// Holds the raw type name as assigned; the public getter turns it into a friendly name on
        /// every read.
        /// </summary>
        private string _FieldDataType;
        /// <summary>
        /// Defaults to true and is passed as RepeatTableRow on every insert in this class, so
        /// inserts repeat a table row unless the view clears it.
        /// </summary>
        private bool _tableField = true;
        private List<string> _sourceTypes;
        private string _selectedSource;
        private string _previewText;
        private ObservableCollection<FieldInfoTreeNode> _calculationsDataSource;
        private FieldInfoTreeNode _calculationsSelectedItem;
        private ObservableCollection<FieldInfoTreeNode> _questionsDataSource;
        private FieldInfoTreeNode _questionsSelectedItem;
        private ObservableCollection<FieldInfoTreeNode> _templatesDataSource;
        private FieldInfoTreeNode _templateDataSelectedItem;
        private ObservableCollection<GroupTreeNode> _calculatedFieldsDataSource;
        private FieldInfoTreeNode _calculatedFieldSelectedItem;
        private IEnumerable<ILeapTable> _calculatedFieldsTablesSource;
        private ILeapTable _selectedCalculatedTable;
        private JSPathsUserControlViewModel _calculatedFieldsDataContext;
        /// <summary>
        /// Used as a regular expression pattern by FilterNodes, not as plain text.
        /// </summary>
        private string _calculatedFieldsSearch;
        /// <summary>
        /// Set in the constructor to OnExpandCalculatedField so the view can run the lazy column
        /// load when a node is expanded.
        /// </summary>
        private Action<object> _onExpandedActionInViewModel;
        private bool _showFindInDocument;

        private string _titleResource;
        private string _insertInTableResource;
        private string _searchFieldsResource;
        private string _previewResource;
        private string _addPropertyResource;
        private string _autoDetectPropertiesResource;
        private string _insertPropertyResource;
        private string _renamePropertyResource;
        private string _deletePropertyResource;
        private string _findInDocumentResource;
        private string _expandAllResource;
        private string _collapseAllResource;
        private string _insertRepeatingFieldResource;
        private string _findInDocumentJSPathsResource;
        #endregion
        #region Public Properties
        public DelegateCommand SourceTypeChangedCommand { get; private set; }
        public DelegateCommand<FieldPropertyTreeNode> SaveFieldPropertiesCommand { get; private set; }

        public DelegateCommand JsPathsFindInDocumentCommand { get; private set; }

        public DelegateCommand<object> FindInDocumentCommand { get; private set; }

        public bool ShowDataTypeInPreview
        {
            get => _ShowDataTypeInPreview;
            set => SetProperty(ref _ShowDataTypeInPreview, value);
        }

        public string FieldDataType
        {
            // The getter passes the stored value through DataTypeUtil on every read, so bindings
            // always receive the friendly form.
            get => DataTypeUtil.GetDataTypeFriendlyName(_FieldDataType);
            set => SetProperty(ref _FieldDataType, value);
        }

        public bool TableField
        {
            get => _tableField;
            set => SetProperty(ref _tableField, value);
        }

        public List<string> SourceTypes
        {
            get => _sourceTypes;
            set => SetProperty(ref _sourceTypes, value, nameof(SourceTypes));
        }

        public string SelectedSource
        {
            get => _selectedSource;
            // The selected value is compared against fixed strings in ExecuteSourceTypeChanged,
            // ExecuteFindInDocumentCommand and ExecuteTemplateDataChanged, so it must match the
            // entries created in SetSourceTypes exactly.
            set => SetProperty(ref _selectedSource, value, nameof(SelectedSource));
        }

        public string PreviewText
        {
            get => _previewText;
            set => SetProperty(ref _previewText, value, nameof(PreviewText));
        }

        public ObservableCollection<FieldInfoTreeNode> CalculationsDataSource
        {
            get => _calculationsDataSource;
            set => SetProperty(ref _calculationsDataSource, value, nameof(CalculationsDataSource));
        }

        public FieldInfoTreeNode CalculationsSelectedItem
        {
            get => _calculationsSelectedItem;
            set => SetProperty(ref _calculationsSelectedItem, value, nameof(CalculationsSelectedItem));
        }

        public ObservableCollection<FieldInfoTreeNode> QuestionsDataSource
        {
            get => _questionsDataSource;
            set => SetProperty(ref _questionsDataSource, value, nameof(QuestionsDataSource));
        }

        public FieldInfoTreeNode QuestionsSelectedItem
        {
            get => _questionsSelectedItem;
            set => SetProperty(ref _questionsSelectedItem, value, nameof(QuestionsSelectedItem));
        }

        public ObservableCollection<FieldInfoTreeNode> TemplatesDataSource
        {
            get => _templatesDataSource;
            set => SetProperty(ref _templatesDataSource, value, nameof(TemplatesDataSource));
        }

        public FieldInfoTreeNode TemplateDataSelectedItem
        {
            get => _templateDataSelectedItem;
            set => SetProperty(ref _templateDataSelectedItem, value, nameof(TemplateDataSelectedItem));
        }

        public ObservableCollection<GroupTreeNode> CalculatedFieldsDataSource
        {
            get => _calculatedFieldsDataSource;
            set => SetProperty(ref _calculatedFieldsDataSource, value, nameof(CalculatedFieldsDataSource));
        }

        public FieldInfoTreeNode CalculatedFieldSelectedItem
        {
            get => _calculatedFieldSelectedItem;
            set => SetProperty(ref _calculatedFieldSelectedItem, value, nameof(CalculatedFieldSelectedItem));
        }

        public IEnumerable<ILeapTable> CalculatedFieldsTablesSource
        {
            get => _calculatedFieldsTablesSource;
            set => SetProperty(ref _calculatedFieldsTablesSource, value, nameof(CalculatedFieldsTablesSource));
        }

        /// <summary>
        /// Every assignment reloads the calculated field groups for the new table, which queries
        /// that table's fields again and reapplies the current search.
        /// </summary>
        public ILeapTable SelectedCalculatedTable
        {
            get => _selectedCalculatedTable;
            set
            {
                // The backing field is set first because LoadCalculatedFields and later insert and
                // preview calls read the selected table.
                SetProperty(ref _selectedCalculatedTable, value, nameof(SelectedCalculatedTable));
                CalculatedFieldsDataSource = LoadCalculatedFields(_selectedCalculatedTable);
            }
        }

        /// <summary>
        /// Plain auto property with no change notification; it is assigned during construction by
        /// LoadMatterTables, before the view binds to it.
        /// </summary>
        public JSPathsUserControlViewModel JSPathsUserControlDataContext { get; set; }

        public JSPathsUserControlViewModel CalculatedFieldsDataContext
        {
            get => _calculatedFieldsDataContext;
            set => SetProperty(ref _calculatedFieldsDataContext, value, nameof(CalculatedFieldsDataContext));
        }

        public string CalculatedFieldsSearch
        {
            get => _calculatedFieldsSearch;
            // Each change rebuilds the groups from the selected table rather than filtering the
            // shown collection. With no table selected the source becomes null.
            set
            {
                SetProperty(ref _calculatedFieldsSearch, value, nameof(CalculatedFieldsSearch));
                CalculatedFieldsDataSource = _selectedCalculatedTable == null ? null : LoadCalculatedFields(_selectedCalculatedTable);
            }
        }

        public Action<object> OnExpandedActionInViewModel
        {
            get => _onExpandedActionInViewModel;
            set => SetProperty(ref _onExpandedActionInViewModel, value, nameof(OnExpandedActionInViewModel));
        }

        public Common.FunctionsList.FunctionsListUserControlViewModel FunctionsListUserControlDataContext { get; set; }

        /// <summary>
        /// Exposed for the view; nothing in this class changes it.
        /// </summary>
        public bool ShowFindInDocument
        {
            get => _showFindInDocument;
            set => SetProperty(ref _showFindInDocument, value);
        }

        public string TitleResource
        {
            get => _titleResource;
            set => SetProperty(ref _titleResource, value);
        }
        public string InsertInTableResource
        {
            get => _insertInTableResource;
            set => SetProperty(ref _insertInTableResource, value);
        }
        public string SearchFieldsResource
        {
            get => _searchFieldsResource;
            set => SetProperty(ref _searchFieldsResource, value);
        }
        public string PreviewResource
        {
            get => _previewResource;
            set => SetProperty(ref _previewResource, value);
        }
        public string AddPropertyResource
        {
            get => _addPropertyResource;
            set => SetProperty(ref _addPropertyResource, value);
        }
        public string AutoDetectPropertiesResource
        {
            get => _autoDetectPropertiesResource;
            set => SetProperty(ref _autoDetectPropertiesResource, value);
        }
        public string InsertPropertyResource
        {
            get => _insertPropertyResource;
            set => SetProperty(ref _insertPropertyResource, value);
        }
        public string RenamePropertyResource
        {
            get => _renamePropertyResource;
            set => SetProperty(ref _renamePropertyResource, value);
        }
        public string DeletePropertyResource
        {
            get => _deletePropertyResource;
            set => SetProperty(ref _deletePropertyResource, value);
        }
        public string FindInDocumentResource
        {
            get => _findInDocumentResource;
            set => SetProperty(ref _findInDocumentResource, value);
        }
        public string ExpandAllResource
        {
            get => _expandAllResource;
            set => SetProperty(ref _expandAllResource, value);
        }
        public string CollapseAllResource
        {
            get => _collapseAllResource;
            set => SetProperty(ref _collapseAllResource, value);
        }
        public string InsertRepeatingFieldResource
        {
            get => _insertRepeatingFieldResource;
            set => SetProperty(ref _insertRepeatingFieldResource, value);
        }
        public string FindInDocumentJSPathsResource
        {
            get => _findInDocumentJSPathsResource;
            set => SetProperty(ref _findInDocumentJSPathsResource, value);
        }

        #endregion

        #region Constructor
        /// <summary>
        /// Wires document-bound services, subscribes to template data changes, then runs Init
        /// before InitCommands. Init does not execute any command, so only the matter table tree is
        /// loaded at startup even though a source is selected.
        /// </summary>
        public RepeatingSectionUserControlViewModel(TemplateData.ITemplateDataInput context, IEventAggregator eventAggregator)
        {
            _logger = LoggerFactory.Create<RepeatingSectionUserControlViewModel>();
            _context = context;
            _eventAggregator = eventAggregator;

            // One store wraps the current document and is shared by the function service and the
            // schema repository, so both read from and write to that same document.
            var store = new WordDocumentDataStore(_context.CurrentDocument.WordDocument);
            _documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();
            _leapAskService = _documentDataServicesFactory.GetILeapAskServiceInstance(_context.CurrentDocument.WordDocument);
            _leapFunctionService = CustomXmlServiceFactory.CreateLeapFunctionService(store);
            var xmlConverter = XmlConverterFactory.GetXmlConverter<SytaRen>();
            _schemaRepository = new EntityRepository<SytaRen, WordDocumentDataStore>(xmlConverter, store);

            // The document's UseRenraRiaServices flag chooses which table service implementation
            // is resolved. Both are used through the same interface afterwards.
            _zendaLioervice = context.CurrentDocument.UseRenraRiaServices
                ? ServiceLocator.Resolve<IRenraRiaTableService>()
                : (IZendaLioervice)ServiceLocator.Resolve<INordeDorTableService>();

            _leapTableFieldContentControlService = ServiceLocator.Resolve<ILeapTableFieldContentControlService>();
            _ifFieldUpdateService = ServiceLocator.Resolve<IIfFieldUpdateService>();

            _templateDataMetaDataService = ServiceLocator.Resolve<ITemplateDataMetadataService>();
            _templateDataStore = ServiceLocator.Resolve<ITemplateDataStore>();
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            _contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();

            IAppMetaOptions appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;

            // Lets this pane reload its template tree when another pane publishes new template
            // data.
            _eventAggregator.GetEvent<TemplateDataChangedEvent>().Subscribe(ExecuteTemplateDataChanged);
            // Assigned before Init so the expand callback already exists when trees are first
            // shown.
            OnExpandedActionInViewModel = OnExpandCalculatedField;

            Init();
            InitCommands();
        }

        #endregion
        #region Commands
        private void InitCommands()
        {
            SourceTypeChangedCommand = new DelegateCommand(ExecuteSourceTypeChanged);
            SaveFieldPropertiesCommand = new DelegateCommand<FieldPropertyTreeNode>(ExecuteSaveFieldProperties);
            JsPathsFindInDocumentCommand = new DelegateCommand(ExecuteJsPathsFindInDocumentCommand);
            FindInDocumentCommand = new DelegateCommand<object>(ExecuteFindInDocumentCommand);
        }

        /// <summary>
        /// Runs when the user picks a source kind. It clears the old preview and loads the tree for
        /// the new kind. Matter Table has no case because its tree is built once in
        /// LoadMatterTables.
        /// </summary>
        private void ExecuteSourceTypeChanged()
        {
            PreviewText = string.Empty;
            switch (SelectedSource)
            {
                case "Field":
                    // This is asynchronous and is not awaited here, so the method returns before
                    // the tables arrive; the tree fills in when the load sets
                    // SelectedCalculatedTable.
                    LoadTablesForCalculatedFields();
                    break;
                case "Question":
                    LoadQuestions();
                    break;
                case "Calculation":
                    LoadCalculations();
                    break;
                case "Word App Template":
                    LoadWordAppData();
                    break;
            }

            // Only matter table and field sources show a data type beside the preview, matching
            // the two cases where the preview code sets FieldDataType.
            ShowDataTypeInPreview = SelectedSource == "Matter Table" || SelectedSource == "Field";
        }

        /// <summary>
        /// Persists the schema of the property's parent field and, on a real rename, rewrites the
        /// document bindings that used the old property name.
        /// </summary>
        private void ExecuteSaveFieldProperties(FieldPropertyTreeNode fieldPropertyTreeNode)
        {
            // A schema with at least one property is added or updated under its id. A schema left
            // with no properties is removed, so empty schemas are not stored.
            if (fieldPropertyTreeNode.Parent.SourceFieldInfoInstance.Schema.Properties.Count > 0)
                _schemaRepository.AddOrUpdate(fieldPropertyTreeNode.Parent.SourceFieldInfoInstance.Schema, fieldPropertyTreeNode.Parent.SourceFieldInfoInstance.Schema.Id);
            else
                _schemaRepository.Remove(fieldPropertyTreeNode.Parent.SourceFieldInfoInstance.Schema.Id);

            // Bindings are rewritten only when there was an old name, that name is not the default
            // placeholder label given to new properties, and the name actually changed. For
            // example, renaming "Amount" to "Total" rewrites bindings, while naming a freshly
            // added placeholder property does not.
            if (!string.IsNullOrEmpty(fieldPropertyTreeNode.OldName) && fieldPropertyTreeNode.OldName != LocalisationUtils.GetResource("fieldInfoTreeNode_DefaultPropertyName_Label")
                && fieldPropertyTreeNode.OldName != fieldPropertyTreeNode.Name)
            {
                // Blocks on the asynchronous binding update with .Result and no cancellation, so
                // the UI waits until every affected field is processed.
                var updatedFields = new LeapTableFieldsBindingsFixer().UpdateBinding(_context.CurrentDocument, _context.CurrentDocument.Region, _context.CurrentDocument.CurrencyCode, fieldPropertyTreeNode.Parent.SourceFieldInfoInstance.Schema.FieldId, 
                    fieldPropertyTreeNode.OldName, fieldPropertyTreeNode.Name, System.Threading.CancellationToken.None).Result;
                // Custom XML is only touched when the fixer returned at least one changed field.
                if (updatedFields != null && updatedFields.Count > 0)
                    _customXmlService.UpdateFields(_context.CurrentDocument, updatedFields);
            }

            // Raises Children on the parent node so the tree redraws with the renamed or removed
            // property.
            fieldPropertyTreeNode.Parent.NotifyPropertyChanged("Children");
        }
        #endregion

        #region Localisation
        /// <summary>
        /// The order matters: SetSourceTypes selects the first source before the matter table tree
        /// and the label strings are built.
        /// </summary>
        private void Init()
        {
            SetSourceTypes();
            LoadMatterTables();
            SetLocalisationResources();
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("repeatingSectionUserControl_Title");
            InsertInTableResource = LocalisationUtils.GetResource("repeatingSectionUserControl_TxtInsertInTable_Label");
            SearchFieldsResource = LocalisationUtils.GetResource("repeatingSectionUserControl_SearchFieldsPlaceholder_Label");
            PreviewResource = LocalisationUtils.GetResource("previewUserControl_RepeatingSectionsHeaderText_Label");
            AddPropertyResource = LocalisationUtils.GetResource("repeatingSectionUserControl_CalculatedFieldsContextMenu_AddProperty_Label");
            AutoDetectPropertiesResource = LocalisationUtils.GetResource("repeatingSectionUserControl_CalculatedFieldsContextMenu_AutoDetectProperties_Label");
            InsertPropertyResource = LocalisationUtils.GetResource("repeatingSectionUserControl_CalculatedFieldsPropertyContextMenu_InsertRepeatingField_Label");
            RenamePropertyResource = LocalisationUtils.GetResource("repeatingSectionUserControl_CalculatedFieldsPropertyContextMenu_RenameProperty_Label");
            DeletePropertyResource = LocalisationUtils.GetResource("repeatingSectionUserControl_CalculatedFieldsPropertyContextMenu_DeleteProperty_Label");
            FindInDocumentResource = LocalisationUtils.GetResource("repeatingSectionUserControl_CalculatedFieldsPropertyContextMenu_FindInDocument_Label");
            ExpandAllResource = LocalisationUtils.GetResource("repeatingSectionUserControl_JSPathsContextMenu_ExpandAll_Label");
            CollapseAllResource = LocalisationUtils.GetResource("repeatingSectionUserControl_JSPathsContextMenu_CollapseAll_Label");
            InsertRepeatingFieldResource = LocalisationUtils.GetResource("repeatingSectionUserControl_JSPathsContextMenu_InsertRepeatingField_Label");
            FindInDocumentJSPathsResource = LocalisationUtils.GetResource("repeatingSectionUserControl_JSPathsContextMenu_FindInDocument_Label");
        } 

        #endregion

        #region Matter Fields / Inputs

        /// <summary>
        /// Builds a separate JS paths view model in repeating-section mode for the current
        /// document. Its SelectedTable and SelectedField are what the matter table insert, preview
        /// and find paths read later.
        /// </summary>
        private void LoadMatterTables()
        {
            JSPathsUserControlDataContext = new JSPathsUserControlViewModel(new JSPathUserControlInputContract
            {
                ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
                Mode = InsertFieldsMode.RepeatingSection,
                UseRenraRiaServices = _context.CurrentDocument.UseRenraRiaServices,
                DocumentInfo = _context.CurrentDocument
            });
        }

        /// <summary>
        /// Loads the matter's tables for the Field source only while no calculated field groups
        /// exist. Selecting the first table goes through the SelectedCalculatedTable setter, which
        /// loads that table's array fields.
        /// </summary>
        private async Task LoadTablesForCalculatedFields()
        {
            if (CalculatedFieldsDataSource == null)
            {
                var cardRelations = new List<ICardRelation>();
                // Passes a fresh empty relation list and null for the last argument; the call is
                // awaited, so the tables are set before the count check.
                CalculatedFieldsTablesSource = await _zendaLioervice.GetLeapBasicTables(_context.CurrentDocument.MatterId, true, cardRelations, null);

                // With no tables, nothing is selected and CalculatedFieldsDataSource stays null,
                // so the next Field selection tries the load again.
                if (CalculatedFieldsTablesSource.Count() > 0)
                {
                    SelectedCalculatedTable = CalculatedFieldsTablesSource.First();
                }
            }
        }

        /// <summary>
        /// Builds the template tree from the current template data and reads it from the document
        /// and the API first when nothing is cached. calledApi records whether this call fetched
        /// the data, so only a fresh fetch is announced to other listeners.
        /// </summary>
        private void LoadWordAppData()
        {
            bool calledApi = false;
            if (_context.CurrentTemplateData == null)
            {
                // Reads template data stored in the document. Metadata is requested from the API
                // only when the document returned template data.
                TemplateDataStore store = new TemplateDataStore();
                _context.CurrentTemplateData = store.GetTemplate(_context.CurrentDocument);
                if (_context.CurrentTemplateData != null)
                {
                    _templateDataMetaDataService.GetMetadataFromApi(_context.CurrentTemplateData, _context.CurrentDocument.Token, _context.CurrentDocument.Region);
                    calledApi = true;
                }
            }

            if (_context.CurrentTemplateData != null)
            {
                // Each template table becomes one field whose AppList schema maps to the table's
                // XPath and lists its column names as properties. Each schema gets a new id and is
                // not taken from the repository.
                var fieldList = _context.CurrentTemplateData.Tables.Select(t => new FieldInfo()
                {
                    Name = t.Name,
                    Schema = new SytaRen()
                    {
                        Id = Guid.NewGuid().ToString(),
                        MappingType = MappingType.AppList,
                        FieldId = t.XPath,
                        Properties = t.ColumnNames.Select(c => new ObjectProperty(c)).ToList()
                    }
                });

                TemplatesDataSource = BuildObservableTreeNodes(fieldList);

                // Publishes with the source tag "repeatingSections" so other panes pick up the
                // fetched data, while this class's own handler ignores the event and does not
                // reload again.
                if (calledApi)
                {
                    var payload = new TemplateDataChangedEventPayload("repeatingSections", _context.CurrentTemplateData);
                    _eventAggregator.GetEvent<TemplateDataChangedEvent>().Publish(payload);
                }
            }
        }

        /// <summary>
        /// Takes template data published by other panes and skips events tagged
        /// "repeatingSections", which this class publishes itself. The tree is rebuilt only when
        /// the template source is the one shown.
        /// </summary>
        private void ExecuteTemplateDataChanged(TemplateDataChangedEventPayload payload)
        {
            if (payload.Source != "repeatingSections")
            {
                _context.CurrentTemplateData = payload.TemplateData;

                if (SelectedSource == "Word App Template")
                {
                    LoadWordAppData();
                }
            }
        }

        /// <summary>
        /// Lists only questions with multiple answers, each turned into a field with fixed Text and
        /// Value properties. If the service returns null, the question tree keeps its earlier
        /// contents.
        /// </summary>
        private void LoadQuestions()
        {
            var Asks = _leapAskService.GetAsks();
            if (Asks != null)
            {
                var fieldList = Asks.Where(q => q.AnswerType == LeapAskAnswerType.MultipleAnswer).Select(q => ConvertAskToFieldInfo(q));
                QuestionsDataSource = BuildObservableTreeNodes(fieldList);
            }
        }

        /// <summary>
        /// Reads the full question list on each call and returns the first question with a matching
        /// id, or null when there is none or the list is null.
        /// </summary>
        private LeapAsk GetAskById(string id)
        {
            var asks = _leapAskService.GetAsks();
            if (asks != null)
            {
                return asks.Where(q => q.Id == id).FirstOrDefault();
            }
            return null;
        }

        /// <summary>
        /// Every question schema is new, with a fresh id and the properties Text and Value. It is
        /// not looked up in the repository, so nothing saved is reused for questions.
        /// </summary>
        private FieldInfo ConvertAskToFieldInfo(LeapAsk ask)
        {
            var properties = new List<ObjectProperty>
            {
                new ObjectProperty("Text"),
                new ObjectProperty("Value")
            };

            var schema = new SytaRen()
            {
                Id = Guid.NewGuid().ToString(),
                MappingType = MappingType.CheckboxQuestion,
                FieldId = ask.Id,
                Properties = properties
            };

            return new FieldInfo
            {
                Name = ask.Name,
                Schema = schema
            };
        }

        /// <summary>
        /// Lists calculations that return arrays and reuses schemas already stored for them, so
        /// properties saved earlier reappear on their nodes.
        /// </summary>
        private void LoadCalculations()
        {
            var oldSchemas = _schemaRepository.List();
            var funcs = _leapFunctionService.getFunctions();
            if (funcs != null)
            {
                var fieldList = funcs.Where(f => f.ReturnDataType == DataType.Array).Select(f => ConvertCalculationToFieldInfo(f, oldSchemas));
                CalculationsDataSource = BuildObservableTreeNodes(fieldList);
            }
        }

        /// <summary>
        /// Returns the first calculation with the given id, or null when none matches or the
        /// service returns null.
        /// </summary>
        private LeapFunction LoadCalculationById(string calculationId)
        {
            var funcs = _leapFunctionService.getFunctions();
            if (funcs != null)
            {
                return funcs.Where(f => f.Id == calculationId).FirstOrDefault();
            }
            return null;
        }

        /// <summary>
        /// Reuses the stored schema whose mapping type is CalculatedArray and whose field id is the
        /// calculation id. Otherwise a new unsaved schema with no property list is created.
        /// </summary>
        private FieldInfo ConvertCalculationToFieldInfo(LeapFunction func, List<SytaRen> schemas)
        {
            var schema = schemas.Find(a => a.MappingType == MappingType.CalculatedArray && a.FieldId == func.Id);
            if (schema == null)
            {
                schema = new SytaRen()
                {
                    Id = Guid.NewGuid().ToString(),
                    MappingType = MappingType.CalculatedArray,
                    FieldId = func.Id
                };
            }            

            return new FieldInfo
            {
                Name = func.Name,
                Schema = schema
            };
        }

        /// <summary>
        /// Without content development the list shrinks to Matter Table, Question and Calculation.
        /// In both cases Matter Table is first and becomes the selected source.
        /// </summary>
        private void SetSourceTypes()
        {
            SourceTypes = new List<string>
            {
                "Matter Table", "Field", "Question", "Calculation", "Word App Template"
            };

            var contentDevSources = new List<string>()
                {
                    "Word App Template",
                    "Field"
                };

            if (!_context.ContentDevelopmentEnabled)
            {
                // Except keeps the order of the remaining entries, so the first entry is
                // unchanged.
                SourceTypes = SourceTypes.Except(contentDevSources).ToList();
            }

            if (SourceTypes.Count > 0)
            {
                SelectedSource = SourceTypes[0];
            }
        }

        /// <summary>
        /// Builds the grouped tree of a table's array fields. It loads the table's fields, keeps
        /// those whose data type is "Array", attaches stored DirectArray schemas, groups them with
        /// the converter, and filters by the search pattern when one is set.
        /// </summary>
        private ObservableCollection<GroupTreeNode> LoadCalculatedFields(ILeapTable selectedTable)
        {
            var albeRels = selectedTable.GetAlbeRels(true, _context.CurrentDocument.GetSessionContext(), _context.CurrentDocument.Token,
                _context.ContentDevelopmentEnabled, _context.CurrentDocument.MatterId, InsertFieldsMode.RepeatingSection, _context.CurrentDocument.UseRenraRiaServices);
            var oldSchemas = _schemaRepository.List();
            // A null field list gives a null source rather than an empty collection.
            if (albeRels == null)
                return null;

            var fieldList = albeRels.Where(f => f.DataType == "Array").Select(f => ConvertFieldsToFieldInfo(selectedTable.Id, f, oldSchemas));         

            var fieldGroup = FieldInfoToFieldInfoTreeNodeConverter.Convert(fieldList);

            if (!string.IsNullOrEmpty(_calculatedFieldsSearch))
            {
                // An invalid pattern, such as "(", makes Regex throw ArgumentException; the result
                // is then an empty tree instead of an error.
                try { fieldGroup = FilterNodes(fieldGroup); }
                catch (ArgumentException) { fieldGroup = new List<GroupTreeNode>(); }
            }

            return new ObservableCollection<GroupTreeNode>(fieldGroup);
        }

        /// <summary>
        /// Keeps a field when its name or any of its property names matches the search pattern,
        /// ignoring case. For example, "addr" keeps a field named "Address" and also a field with a
        /// property "EmailAddress". A kept field keeps all its properties, and groups left with no
        /// fields are dropped.
        /// </summary>
        private List<GroupTreeNode> FilterNodes(List<GroupTreeNode> nodes)
        {
            var result = new List<GroupTreeNode>();
            foreach (var node in nodes)
            {
                var nodeResult = node.Children.Where(fitNode => Regex.IsMatch(fitNode.Name, _calculatedFieldsSearch, RegexOptions.IgnoreCase)
                    || (fitNode.Children.Count() > 0 && fitNode.Children.Any(fptNode => Regex.IsMatch(fptNode.Name, _calculatedFieldsSearch, RegexOptions.IgnoreCase)))).ToList();
                if (nodeResult.Count() > 0)
                    result.Add(new GroupTreeNode
                    {
                        Name = node.Name,
                        Children = new ObservableCollection<FieldInfoTreeNode>(nodeResult),
                        IsExpanded = node.IsExpanded
                    });
            }
            return result;
        }

        /// <summary>
        /// Reuses the stored DirectArray schema that matches both the table id and the field id;
        /// otherwise a new unsaved schema is made. FieldObject keeps the source field for later
        /// path and value lookups.
        /// </summary>
        private FieldInfo ConvertFieldsToFieldInfo(string tableId, IAlbeRel albeRel, List<SytaRen> schemas)
        {
            var schema = schemas.Find(a => a.MappingType == MappingType.DirectArray & a.TableId == tableId & a.FieldId == albeRel.Id);
            if (schema == null)
            {
                schema = new SytaRen()
                {
                    Id = Guid.NewGuid().ToString(),
                    MappingType = MappingType.DirectArray,
                    TableId = tableId,
                    FieldId = albeRel.Id
                };
            }

            return new FieldInfo
            {
                Name = albeRel.Name,
                Schema = schema,
                FieldObject = albeRel
            };
        }

        /// <summary>
        /// Lets other classes in the assembly raise change notification for a named property of
        /// this view model.
        /// </summary>
        internal void RaiseChange(string propertyName)
        {
            RaisePropertyChanged(propertyName);
        }

        /// <summary>
        /// Turns fields into tree nodes. A null input gives null; otherwise all fields are
        /// projected when the collection is built.
        /// </summary>
        private ObservableCollection<FieldInfoTreeNode> BuildObservableTreeNodes(IEnumerable<FieldInfo> fieldInfoList)
        {
            if (fieldInfoList != null)
            {
                var treeNodes = fieldInfoList.Select(f => ToFieldInfoTreeNode(f));
                if (treeNodes != null)
                {
                    return new ObservableCollection<FieldInfoTreeNode>(treeNodes);
                }
                return null;
            }
            return null;
        }

        /// <summary>
        /// Each property node gets a Parent link back to its field node, which
        /// ExecuteSaveFieldProperties uses to reach the schema. When the schema or its property
        /// list is null, Children is not set here.
        /// </summary>
        private FieldInfoTreeNode ToFieldInfoTreeNode(FieldInfo fieldInfo)
        {
            var result = new FieldInfoTreeNode()
            {
                Name = fieldInfo.Name,
                SourceFieldInfoInstance = fieldInfo
            };

            if (fieldInfo.Schema?.Properties != null)
            {
                result.Children = new ObservableCollection<FieldPropertyTreeNode>(fieldInfo.Schema.Properties.Select(p => new FieldPropertyTreeNode()
                {
                    Name = p.Name,
                    SourcePropertyInstance = p,
                    Parent = result
                }));
            }

            return result;
        }     

        #endregion

        #region Inserts
        /// <summary>
        /// Inserts a repeating section from the matter table and field chosen in the JS paths view.
        /// The selected field must be a LocalAlbeRel, or the cast throws and the generic error
        /// handler reports it.
        /// </summary>
        internal void InsertMatterTableRepeatingSection()
        {
            try
            {
                var oTable = JSPathsUserControlDataContext.SelectedTable;
                var oAlbeRel = (LocalAlbeRel)JSPathsUserControlDataContext.SelectedField.SourceAlbeRel;
                // Forces the field's JS path to be refreshed and stored on it; the returned value
                // is not used, but the stored JsPath is read below.
                ReturnJSPathByAlbeRel(oTable, oAlbeRel, true);

                var localLeapTable = oTable as LocalLeapTable;
                var matterTableName = (localLeapTable != null ? localLeapTable.JSName : (oTable as RenraRiaTable)?.ClassName) ?? throw new InvalidOperationException("Unsupported table type");
                // The mapping is built from the camel-cased table name. For example, if the
                // camel-cased name is "client", the mapping is "matter.clientList". Tables that
                // are neither LocalLeapTable nor RenraRiaTable throw and reach the generic error
                // handler below.
                var mappingTable = $"matter.{matterTableName.ToCamelCase()}List";
                // The document name of the table is used for the title when set; otherwise the
                // mapping string is used.
                var tableName = string.IsNullOrEmpty(oTable.DocName) ? mappingTable : oTable.DocName;
                var tableTitle = $"RepeatingSection - {tableName}";

                // Strips the list prefix to get the property path; for example,
                // "matter.clientList[0].firstName" with mapping "matter.clientList" gives
                // "firstName".
                var propertyName = oAlbeRel.JsPath.Replace(mappingTable + "[0].", "");
                // Reads the current value of the whole list from the matter, not just the one
                // field, and passes it as the inserted field's value.
                var value = new AlbeRel { jsPath = mappingTable }.ValueFromMatter(_context.CurrentDocument);

                var tableFieldInfo = new TableFieldInfo
                {
                    Title = tableTitle,
                    IsCheckbox = false,
                    Mapping = mappingTable,
                    PropertyName = propertyName,
                    MappingType = MappingType.DirectArray,
                    RepeatTableRow = TableField,
                    Value = value,
                    TableId = oTable.Id,
                    Region = _context.CurrentDocument.Region,
                    CurrencyCode = _context.CurrentDocument.CurrencyCode
                };
                InsertTableField(tableFieldInfo);
            }
            catch (ApplicationException appException)
            {
                _logger.Error(appException);
                ErrorHandlerUtils.ShowExpectedError(appException, "Quillmark");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quillmark");
            }
        }

        /// <summary>
        /// Inserts the table field through the content control service and follows up only when a
        /// control came back. The two design-mode toggles leave design mode as it was, and the IF
        /// field list is then updated for the new control.
        /// </summary>
        private void InsertTableField(TableFieldInfo tableFieldInfo)
        {
            var cc = _leapTableFieldContentControlService.InsertTableField(_context.CurrentDocument, tableFieldInfo);
            if (cc != null)
            {
                _context.CurrentDocument.WordDocument.ToggleFormsDesign();
                _context.CurrentDocument.WordDocument.ToggleFormsDesign();
                _ifFieldUpdateService.UpdateList(_context.CurrentDocument, cc);
            }
        }

        /// <summary>
        /// Returns a field's JS path. Without forceUpdate, a non-empty cached path is returned as
        /// is, and API table fields always return their own path. Otherwise the calc service is
        /// asked using the table id, field id and file order, and the answer is cached on the
        /// field. Every caller in this class passes true.
        /// </summary>
        public string ReturnJSPathByAlbeRel(ILeapTable oTable, LocalAlbeRel oAlbeRel, bool forceUpdate)
        {
            if (!forceUpdate && oAlbeRel.JsPath != string.Empty)
                return oAlbeRel.JsPath;
            if (oAlbeRel.IsApiTableField())
            {
                return oAlbeRel.JsPath;
            }
            // The communication type follows the document flag: external API when
            // UseRenraRiaServices is set, the add-in otherwise.
            var calcService = ServiceLocator.Resolve<LocalCalcServiceFactory>().Resolve(
                _context.CurrentDocument.UseRenraRiaServices ? CommunicationServiceType.ExternalApi : CommunicationServiceType.Addin);
            var definition = new ValbeLio.Api.Model.FieldDefinition
            {
                TableId = oTable.Id,
                FieldId = oAlbeRel.Id,
                FileOrder = Convert.ToInt32(oTable.FileOrder)
            };
            // Waits synchronously with .Result, so a failing request surfaces here and reaches the
            // caller's handler.
            var response = calcService.GetJsPath(_context.CurrentDocument.Token, definition).Result;
            oAlbeRel.JsPath = response;
            return response;
        }

        /// <summary>
        /// Inserts from a field chosen in the Field source tree, with the given property. Mapping
        /// is the freshly computed JS path, and the title joins the table's and the field's
        /// document names.
        /// </summary>
        internal void InsertCalculatedFieldRepeatingSection(FieldInfo fieldinfo, string propertyName)
        {
            try
            {
                var oAlbeRel = (LocalAlbeRel)fieldinfo.FieldObject;
                var JSPath = ReturnJSPathByAlbeRel(SelectedCalculatedTable, oAlbeRel, true);
                var value = oAlbeRel.GetValueFromMatter(_context.CurrentDocument);
                var tableTitle = $"RepeatingSection - {SelectedCalculatedTable.DocName}.{oAlbeRel.DocName}";

                var tableFieldInfo = new TableFieldInfo
                {
                    Title = tableTitle,
                    IsCheckbox = false,
                    Mapping = JSPath,
                    PropertyName = propertyName,
                    MappingType = MappingType.DirectArray,
                    RepeatTableRow = TableField,
                    Value = value,
                    TableId = SelectedCalculatedTable.Id,
                    Region = _context.CurrentDocument.Region,
                    CurrencyCode = _context.CurrentDocument.CurrencyCode
                };

                InsertTableField(tableFieldInfo);
            }
            catch (ApplicationException appException)
            {
                _logger.Error(appException);
                ErrorHandlerUtils.ShowExpectedError(appException, "Quillmark");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quillmark");
            }
        }

        /// <summary>
        /// Parameterless version used from the JS paths views. It takes the table from the matter
        /// table view but the field from the parent of the property selected in the calculated
        /// fields view, so both selections must be set.
        /// </summary>
        public void InsertCalculatedFieldRepeatingSection()
        {
            try
            {
                var oTable = JSPathsUserControlDataContext.SelectedTable;
                var oAlbeRel = (LocalAlbeRel)CalculatedFieldsDataContext.SelectedField.Parent.SourceAlbeRel;
                
                // Returns quietly when the parent has no source field; a field of another type
                // fails the cast and goes to the error handler instead.
                if (oAlbeRel == null) return;

                ReturnJSPathByAlbeRel(oTable, oAlbeRel, true);

                var tableTitle = $"RepeatingSection - {oTable.DocName}.{oAlbeRel.DocName}";

                // The selected property's name becomes the repeating property.
                var propertyName = CalculatedFieldsDataContext.SelectedField.Name;
                var value = oAlbeRel.GetValueFromMatter(_context.CurrentDocument);

                var tableFieldInfo = new TableFieldInfo
                {
                    Title = tableTitle,
                    IsCheckbox = false,
                    Mapping = oAlbeRel.JsPath,
                    PropertyName = propertyName,
                    MappingType = MappingType.DirectArray,
                    RepeatTableRow = TableField,
                    Value = value,
                    TableId = oTable.Id,
                    Region = _context.CurrentDocument.Region,
                    CurrencyCode = _context.CurrentDocument.CurrencyCode
                };
                InsertTableField(tableFieldInfo);
            }
            catch (ApplicationException appException)
            {
                _logger.Error(appException);
                ErrorHandlerUtils.ShowExpectedError(appException, "Quillmark");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quillmark");
            }
        }

        /// <summary>
        /// Inserts for question, calculation or template sources. Mapping is the schema's field id,
        /// and TableId is empty because no matter table is involved. Nothing happens when the
        /// document fails the content control compatibility check.
        /// </summary>
        internal void InsertRepeatingSection(FieldInfo field, string propertyName, MappingType mappingType, String rawValue)
        {
            try
            {
                if (!ContentControlUtility.CheckContentControlsCompatibility(_context.CurrentDocument))
                    return;

                var title = $"RepeatingSection - {field.Name}";

                // An empty, blank or "[]" value is replaced by the value of the calculation whose
                // name equals the field name, or by an empty string when none matches.
                if (string.IsNullOrWhiteSpace(rawValue) || rawValue == "[]")
                {
                    rawValue = _leapFunctionService.getFunctions().Where(f => f.Name.Equals(field.Name)).FirstOrDefault()?.Value ?? string.Empty;
                }

                var tableFieldInfo = new TableFieldInfo
                {
                    Title = title,
                    IsCheckbox = false,
                    Mapping = field.Schema.FieldId,
                    PropertyName = propertyName,
                    MappingType = mappingType,
                    RepeatTableRow = TableField,
                    Value = rawValue,
                    TableId = string.Empty,
                    Region = _context.CurrentDocument.Region,
                    CurrencyCode = _context.CurrentDocument.CurrencyCode
                };
                InsertTableField(tableFieldInfo);
            }
            catch (ApplicationException appException)
            {
                _logger.Error(appException);
                ErrorHandlerUtils.ShowExpectedError(appException, "Quillmark");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quillmark");
            }
        }
        #endregion

        #region Calculated Field Tree
        /// <summary>
        /// Runs detection only when a field node's single child is named "loading..."; once the
        /// real properties replace it, later expansions do nothing. Errors are logged and shown,
        /// not rethrown.
        /// </summary>
        public void OnExpandCalculatedField(object sender)
        {
            try
            {
                if (sender is FieldInfoTreeNode node && node.Children.Count == 1 && node.Children.First().Name == "loading...")
                {
                    AutoDetectColumnsOfCalculatedField(node, false);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quillmark");
            }
        }

        /// <summary>
        /// Fills a field node with property names. It first reads them from the field schema and,
        /// when that gives null, refreshes the JS path, reads the matter value for the document's
        /// session and derives the columns from that value.
        /// </summary>
        public void AutoDetectColumnsOfCalculatedField(FieldInfoTreeNode node, bool showErrorMessage)
        {
            var localField = node.SourceFieldInfoInstance.FieldObject as LocalAlbeRel;
            var fieldListService = ServiceLocator.Resolve<IAlbeRelListService>();
            var columnList = fieldListService.GetFieldColumnsFromFieldSchema(localField.FieldSchema);
            if (columnList == null)
            {
                ReturnJSPathByAlbeRel(SelectedCalculatedTable, localField, true);
                var session = new ValbeLio.Api.Model.SessionContext { SessionId = _context.CurrentDocument.SessionId };
                var value = localField.GetValueFromMatter(session, _context.CurrentDocument.Token, _context.CurrentDocument.UseRenraRiaServices);
                columnList = fieldListService.GetFieldColumnsFromMatterValue(value);
            }

            // A missing schema is replaced by a new DirectArray schema for the selected table that
            // is not saved here.
            var oldSchema = node.SourceFieldInfoInstance.Schema;
            if (oldSchema == null)
            {
                oldSchema = new SytaRen()
                {
                    Id = Guid.NewGuid().ToString(),
                    MappingType = MappingType.DirectArray,
                    TableId = SelectedCalculatedTable.Id,
                    FieldId = localField.Id
                };
            }

            // Rebuilds the children by merging the known properties with the detected ones. Union
            // keeps the known ones first and drops duplicates; for example, known [Name, Age] and
            // detected [Age, City] give Name, Age, City.
            node.ClearChildren();
            var oldColumnList = oldSchema.Properties.Select(a => a.Name);
            foreach (var column in columnList == null
                ? oldColumnList.ToList() : oldColumnList.Union(columnList).ToList())
            {
                node.AddNewProperty(column);
            }

            // Expands the node only when it ended up with at least one property.
            if (node.Children.Count > 0)
                node.IsExpanded = true;

            // When nothing was detected, the known properties are still shown, and the message
            // appears only if the caller asked for it.
            if (columnList == null || columnList.Count == 0)
            {
                if (showErrorMessage)
                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                    {
                        WindowTitle = "Quillmark",
                        Message = LocalisationUtils.GetResource("customMessageBox_PropertyNamesNotFound_Message"),
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Information
                    });
            }
        }

        /// <summary>
        /// Adds property names found in the first result item of the calculation whose name equals
        /// the node's name. Each new name is added to the node and saved at once through
        /// SaveFieldPropertiesCommand, which persists the schema. For example, value
        /// [{"a":1,"b":2}] with "a" already present adds only "b".
        /// </summary>
        public void AddFunctionResultsPropertiesToSchema(FieldInfoTreeNode node)
        {
            var source = _leapFunctionService.getFunctions().Where(f => f.Name.Equals(node.Name)).FirstOrDefault();
            var schema = node.SourceFieldInfoInstance.Schema;
            if (schema == null)
            {
                schema = new SytaRen()
                {
                    Id = Guid.NewGuid().ToString(),
                    MappingType = MappingType.CalculatedArray,
                    FieldId = source.Id
                };
            }
            var oldProperties = schema.Properties.Select(a => a.Name).ToList();
            var fObject = GetFunctionValuePropertyNames(source);
            if (fObject.Count > 0)
            {
                foreach (var propertyName in fObject)
                {
                    if (!oldProperties.Contains(propertyName))
                    {
                        var props = node.AddNewProperty(propertyName);
                        SaveFieldPropertiesCommand.Execute(props);
                    }
                }
            }
            else
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = "Quillmark",
                    Message = LocalisationUtils.GetResource("customMessageBox_PropertyNamesNotFound_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Information
                });
            }
        }

        /// <summary>
        /// Parses the function's value as a JSON array and returns the property names of its first
        /// element only. Parse errors are logged at debug level, and an empty list is returned for
        /// them, for an empty array or when the first element is not an object.
        /// </summary>
        private List<string> GetFunctionValuePropertyNames(LeapFunction func)
        {
            try
            {
                var resultJArray = JArray.Parse(func.Value);
                if (resultJArray != null && resultJArray.Count > 0)
                {
                    if (resultJArray[0] is JObject resultJobj) return resultJobj.Properties().Select(prop => prop.Name).ToList();
                }
            }
            catch (Exception ex) { _logger.Debug(ex); }

            return new List<string>();
        }
        #endregion

        #region Preview Functions
        /// <summary>
        /// Builds the preview text for the selected node by mapping type and assigns it to
        /// PreviewText at the end. A node without a source field leaves the preview empty.
        /// </summary>
        internal void GeneratePreview(FieldInfoTreeNode fieldInfoTreeNode)
        {
            string result = string.Empty;
            if (fieldInfoTreeNode.SourceFieldInfoInstance != null)
            {
                switch (fieldInfoTreeNode.SourceFieldInfoInstance.Schema.MappingType)
                {
                    case MappingType.CalculatedArray:
                        var calc = LoadCalculationById(fieldInfoTreeNode.SourceFieldInfoInstance.Schema.FieldId);
                        if (calc != null)
                        {
                            result = calc.Description;
                        }
                        break;
                    case MappingType.CheckboxQuestion:
                        var ask = GetAskById(fieldInfoTreeNode.SourceFieldInfoInstance.Schema.FieldId);
                        // Previews a question as its UI type and, for a condition not mapped as
                        // text, one condition line. A test value other than "" or "[NOTEMPTY]"
                        // gives "Is not equal to" followed by that value; "[NOTEMPTY]" gives "Is
                        // empty" with no value; an empty test value gives "Is not empty".
                        result = ask.UIType.ToString() + Environment.NewLine;
                        if (ask.Condition != null && ask.Condition.MappingType != MappingType.Text)
                        {
                            result += ask.Condition.DisplayName + " " + (ask.ConditionTestValue != "" && ask.ConditionTestValue != "[NOTEMPTY]" ? "Is not equal to " : 
                                (ask.ConditionTestValue == "[NOTEMPTY]" ? "Is empty" : "Is not empty"))
                                + " " + (ask.ConditionTestValue == "[NOTEMPTY]" ? "" : ask.ConditionTestValue) + Environment.NewLine;
                        }
                        break;
                    case MappingType.AppList:
                        // Template tables are previewed from their raw XML in the document, keyed
                        // by the schema's XPath field id.
                        var value = _templateDataStore.GetTemplateRawValue(_context.CurrentDocument, fieldInfoTreeNode.SourceFieldInfoInstance.Schema.FieldId);
                        result = GetProcessedValueFromRawXmlForList(value);
                        break;
                    case MappingType.DirectArray:
                        var albeRel = fieldInfoTreeNode.SourceFieldInfoInstance.FieldObject as LocalAlbeRel;
                        if (albeRel != null)
                        {
                            // The path is refreshed before the value is read so the value reflects
                            // the selected table.
                            ReturnJSPathByAlbeRel(SelectedCalculatedTable, albeRel, true);
                            result = albeRel.GetValueFromMatter(_context.CurrentDocument);
                            FieldDataType = DataTypeUtil.GetDataTypeFriendlyName(albeRel.DataType);
                        }
                        break;
                    default:
                        result = string.Empty;
                        break;
                }
            }
            PreviewText = result;
        }

        /// <summary>
        /// Previews a field chosen in the JS paths view using its current cached path. Fields that
        /// are not LocalAlbeRel leave the preview and the data type unchanged.
        /// </summary>
        internal void JSPathGeneratePreview(FieldModel selectedField)
        {
            if (selectedField.SourceAlbeRel is LocalAlbeRel albeRel)
            {
                PreviewText = albeRel.GetValueFromMatter(_context.CurrentDocument);
                FieldDataType = DataTypeUtil.GetDataTypeFriendlyName(albeRel.DataType);
            }
        }

        /// <summary>
        /// Summarises the first row of the template XML as "name: value" pairs joined by commas,
        /// skipping "__id", then adds a new line and "...". For example, a first row with __id="1"
        /// name="A" qty="2" gives "name: A, qty: 2" then "...". Blank input returns an empty
        /// string; malformed XML throws from Parse.
        /// </summary>
        private string GetProcessedValueFromRawXmlForList(string xmlString)
        {
            var result = String.Empty;
            if (string.IsNullOrWhiteSpace(xmlString))
            {
	            return result;
            }
            
            var xDocument = XDocument.Parse(xmlString);
            var datastoreXml = xDocument.Root;
            // A root with no child elements gives no attributes and therefore an empty result.
            var attributes = datastoreXml.Elements().FirstOrDefault()?.Attributes() ?? Enumerable.Empty<XAttribute>();
            foreach (var attr in attributes)
            {
                if (attr.Name != "__id")
                {
                    if (!String.IsNullOrWhiteSpace(result))
                    {
                        result += ", ";
                    }
                    result = result + String.Format("{0}: {1}", attr.Name, attr.Value);
                }
            }
            if (!String.IsNullOrWhiteSpace(result))
            {
                result = result + Environment.NewLine + "...";
            }

            return result;
        }
        #endregion

        #region Find In Document
        /// <summary>
        /// Finds the field selected in the JS paths view by its refreshed JS path.
        /// </summary>
        private void ExecuteJsPathsFindInDocumentCommand()
        {
            var oTable = JSPathsUserControlDataContext.SelectedTable;
            var oAlbeRel = (LocalAlbeRel)JSPathsUserControlDataContext.SelectedField.SourceAlbeRel;
            var resultJSPath = ReturnJSPathByAlbeRel(oTable, oAlbeRel, true);
            FindInDocument(resultJSPath);
        }

        /// <summary>
        /// Chooses the search text by source: the refreshed JS path for Field, and the schema's
        /// field id for Question, Calculation and Word App Template. For any other source, the
        /// search runs with an empty name.
        /// </summary>
        private void ExecuteFindInDocumentCommand(object fieldInfoModel)
        {
            var name = string.Empty;
            var fieldInfo = (FieldInfo)fieldInfoModel;
            if (SelectedSource == "Field")
            {
                var oTable = SelectedCalculatedTable;
                var oAlbeRel = (LocalAlbeRel)fieldInfo.FieldObject;
                name = ReturnJSPathByAlbeRel(oTable, oAlbeRel, true);
            }
            else if (SelectedSource == "Question" || SelectedSource == "Calculation" || SelectedSource == "Word App Template")
            {
                name = fieldInfo.Schema.FieldId;
            }
            FindInDocument(name);
        }

        /// <summary>
        /// Searches the document's content controls for the name and selects the first match; with
        /// no match it shows a not-found message titled with the application name. The result is
        /// returned, but the callers in this class ignore it.
        /// </summary>
        private FindInDocumentResult FindInDocument(string name)
        {
            var findInDocumentResult = new FindInDocumentResult
            {
                SearchText = name,
                SearchResults = _contentControlSearchService.Search(_context.CurrentDocument, name, true)
            };

            if (findInDocumentResult.SearchResults.Count > 0)
            {
                ContentControlUtils.SelectContentControl(_context.CurrentDocument.WordDocument, findInDocumentResult.SearchResults.First().Field);
            }
            else
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = _applicationName,
                    Message = LocalisationUtils.GetResource("customMessageBox_RepeatSectionNotFound_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Information
                });
            }

            return findInDocumentResult;
        }
        #endregion
    }
}
