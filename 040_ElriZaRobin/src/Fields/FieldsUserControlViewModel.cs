/*
 * Drives a panel where the user browses tables and fields and inserts the selected item into the
 * current document as a content control, finds where it is already used, or shows its current
 * value. The constructor resolves services through ServiceLocator and builds the commands, then
 * Init creates the nested JSPathsUserControlViewModel from the context and loads the localised
 * labels. That nested view model owns the selection: every command reads its SelectedTable and
 * SelectedField and does nothing useful while either is null. Insert requests go to
 * HandleInsertField when the item's ItemType is "Field" and to HandleInsertColumn otherwise. The
 * context-menu command sets the Show* flags bound to menu items, and the selection-changed command
 * refreshes SelectedFieldValue and FieldDataType.
 */
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.Communication;
using ElriZa.Robin.Utility;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using MediatR;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using ElriZaContentInterop = ElriZa.Content.Interop;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.Fields
{
    public partial class FieldsUserControlViewModel : BindableBase
    {
        /// <summary>
        /// Created in the constructor and used by both catch blocks, so a failure is logged before
        /// any dialog is shown.
        /// </summary>
        private ElriZa.Services.Logging.ILogger _logger;

        private string _titleResource;
        /// <summary>
        /// Compared with SelectedField.ItemType. Any other item type is treated as a table column
        /// by the insert, value and context-menu code.
        /// </summary>
        private const string ITEMTYPE_FIELD = "Field";
        /// <summary>
        /// Used only by FindInDocument to look up content controls by JsPath or by a built title.
        /// </summary>
        private ElriZa.Services.ContentControls.IContentControlSearchService
            _contentControlSearchService;
        /// <summary>
        /// Read once from IAppMetaOptions. It is used as the window title of the "no fields found"
        /// message box.
        /// </summary>
        private readonly string _applicationName;
        /// <summary>
        /// Supplies the current document, the insert mode and the feature flags. Every insert,
        /// search and value lookup reads it at call time.
        /// </summary>
        private readonly IContext _context;

        public DelegateCommand ExpandAllCommand { get; private set; }
        public DelegateCommand CollapseAllCommand { get; private set; }
        /// <summary>
        /// The parameter is an option string. "singlefield", "richtext" and "checkbox" are tested
        /// directly, and HandleInsertField also passes it through GetOperation.
        /// </summary>
        public DelegateCommand<string> InsertFieldCommand { get; private set; }
        public DelegateCommand SetContextMenuVisibilityCommand { get; private set; }
        public DelegateCommand SelectedFieldChangedCommand { get; private set; }

        /// <summary>
        /// Holds the selection that all commands act on. It stays null until Init runs, and it is
        /// replaced only through the notifying property.
        /// </summary>
        private JSPathsUserControlViewModel _jsPathsUserControlDataContext;

        #region Localisation
        /// <summary>
        /// Filled once by SetLocalisationResources and exposed through the matching notifying
        /// properties for the view's labels.
        /// </summary>
        private string _previewResource;
        private string _expandAllResource;
        private string _collapseAllResource;
        private string _insertFieldResource;
        private string _insertRepeatingFieldResource;
        private string _insertSingleFieldResource;
        private string _insertRichTextFieldResource;
        private string _insertCheckboxResource;
        private string _insertSeparateDateResource;
        private string _insertD1Resource;
        private string _insertD2Resource;
        private string _insertM1Resource;
        private string _insertM2Resource;
        private string _insertY1Resource;
        private string _insertY2Resource;
        private string _insertY3Resource;
        private string _insertY4Resource;
        private string _insertAsEmptyResource;
        private string _insertAsNotEmptyResource;
        private string _findInDocumentResource;
        #endregion

        /// <summary>
        /// Services are resolved before the commands are built, and Init runs last because it reads
        /// _context to create the nested view model and choose the title.
        /// </summary>
        public FieldsUserControlViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _logger = LoggerFactory.Create<FieldsUserControlViewModel>();

            _context = context;
            var appOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appOptions.ApplicationName;
            _contentControlSearchService =
                ServiceLocator.Resolve<ElriZa.Services.ContentControls.IContentControlSearchService>();
            _albeRelCCService =
                ServiceLocator.Resolve<ElriZa.Services.ContentControls.IAlbeRelContentControlService>();

            _leapTableFieldCCService =
                ServiceLocator.Resolve<ElriZa.Services.ContentControls.ILeapTableFieldContentControlService>();

            // The lambdas read _jsPathsUserControlDataContext when they execute, not when they are
            // created. That is why it can be assigned later in Init.
            ExpandAllCommand = new DelegateCommand(() => { _jsPathsUserControlDataContext.ExpandAllCommand.Execute(); });
            CollapseAllCommand = new DelegateCommand(() => { _jsPathsUserControlDataContext.CollapseAllCommand.Execute(); });
            InsertFieldCommand = new DelegateCommand<string>(this.ExecuteInsertFieldCommand);
            SetContextMenuVisibilityCommand = new DelegateCommand(this.ExecuteSetContextMenuVisibilityCommand);
            SelectedFieldChangedCommand = new DelegateCommand(this.ExecuteSelectedFieldChangedCommand);

            Init();
        }

        private void Init()
        {
            // Assigning through the property raises PropertyChanged so the view binds to the new
            // nested view model. The input contract copies the mode and flags from the context at
            // this moment.
            JSPathsUserControlDataContext = new JSPathsUserControlViewModel(new JSPathUserControlInputContract()
            {
                ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
                Mode = _context.Mode,
                UseRenraRiaServices = _context.CurrentDocument.UseRenraRiaServices,
                DocumentInfo = _context.CurrentDocument
            });

            // Labels are loaded after the nested view model. The title depends on the context
            // mode.
            SetLocalisationResources();
        }

        /// <summary>
        /// Forwards to the nested view model, which owns table selection. Fails if called before
        /// Init has assigned it.
        /// </summary>
        public void SetSelectedTable(string tableClassName)
        {
            _jsPathsUserControlDataContext.SelectTable(tableClassName);
        }

        public string TitleResource
        {
            get => _titleResource;
            set => SetProperty(ref _titleResource, value);
        }

        public JSPathsUserControlViewModel JSPathsUserControlDataContext
        {
            get => _jsPathsUserControlDataContext;
            set => SetProperty(ref _jsPathsUserControlDataContext, value);
        }

        #region Localisation
        public string PreviewResource
        {
            get => _previewResource;
            set => SetProperty(ref _previewResource, value);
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

        public string InsertFieldResource
        {
            get => _insertFieldResource;
            set => SetProperty(ref _insertFieldResource, value);
        }

        public string InsertRepeatingFieldResource
        {
            get => _insertRepeatingFieldResource;
            set => SetProperty(ref _insertRepeatingFieldResource, value);
        }

        public string InsertSingleFieldResource
        {
            get => _insertSingleFieldResource;
            set => SetProperty(ref _insertSingleFieldResource, value);
        }

        public string InsertRichTextFieldResource
        {
            get => _insertRichTextFieldResource;
            set => SetProperty(ref _insertRichTextFieldResource, value);
        }

        public string InsertCheckboxResource
        {
            get => _insertCheckboxResource;
            set => SetProperty(ref _insertCheckboxResource, value);
        }

        public string InsertSeparateDateResource
        {
            get => _insertSeparateDateResource;
            set => SetProperty(ref _insertSeparateDateResource, value);
        }

        public string InsertD1Resource
        {
            get => _insertD1Resource;
            set => SetProperty(ref _insertD1Resource, value);
        }

        public string InsertD2Resource
        {
            get => _insertD2Resource;
            set => SetProperty(ref _insertD2Resource, value);
        }

        public string InsertM1Resource
        {
            get => _insertM1Resource;
            set => SetProperty(ref _insertM1Resource, value);
        }

        public string InsertM2Resource
        {
            get => _insertM2Resource;
            set => SetProperty(ref _insertM2Resource, value);
        }

        public string InsertY1Resource
        {
            get => _insertY1Resource;
            set => SetProperty(ref _insertY1Resource, value);
        }

        public string InsertY2Resource
        {
            get => _insertY2Resource;
            set => SetProperty(ref _insertY2Resource, value);
        }

        public string InsertY3Resource
        {
            get => _insertY3Resource;
            set => SetProperty(ref _insertY3Resource, value);
        }

        public string InsertY4Resource
        {
            get => _insertY4Resource;
            set => SetProperty(ref _insertY4Resource, value);
        }

        public string InsertAsEmptyResource
        {
            get => _insertAsEmptyResource;
            set => SetProperty(ref _insertAsEmptyResource, value);
        }

        public string InsertAsNotEmptyResource
        {
            get => _insertAsNotEmptyResource;
            set => SetProperty(ref _insertAsNotEmptyResource, value);
        }

        public string FindInDocumentResource
        {
            get => _findInDocumentResource;
            set => SetProperty(ref _findInDocumentResource, value);
        }

        /// <summary>
        /// Each key is resolved once here. If the mode changes later, the title keeps the text
        /// chosen at construction unless this method runs again.
        /// </summary>
        private void SetLocalisationResources()
        {
            // In eSignatures mode the e-signature title key is used. Every other mode uses the
            // fields title key.
            TitleResource = LocalisationUtils.GetResource(_context.Mode == InsertFieldsMode.eSignatures ? "fieldsUserControl_ESignatures_Title" : "fieldsUserControl_Fields_Title");
            PreviewResource = LocalisationUtils.GetResource("previewUserControl_FieldsHeaderText_Label");

            ExpandAllResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_ExpandAll_Label");
            CollapseAllResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_CollapseAll_Label");
            InsertFieldResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertField_Label");
            InsertRepeatingFieldResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertRepeatingField_Label");
            InsertSingleFieldResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertSingleField_Label");
            InsertRichTextFieldResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertRichTextField_Label");
            InsertCheckboxResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertCheckbox_Label");
            InsertSeparateDateResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertSeparateDateValues_Label");
            InsertD1Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertD1_Label");
            InsertD2Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertD2_Label");
            InsertM1Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertM1_Label");
            InsertM2Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertM2_Label");
            InsertY1Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertY1_Label");
            InsertY2Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertY2_Label");
            InsertY3Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertY3_Label");
            InsertY4Resource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertY4_Label");
            InsertAsEmptyResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertAsEmpty_Label");
            InsertAsNotEmptyResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_InsertAsNotEmpty_Label");
            FindInDocumentResource = LocalisationUtils.GetResource("fieldsUserControl_InsertFieldsContextMenu_FindInDocument_Label");
        }
        #endregion

        /// <summary>
        /// The handler is async void, so the try/catch here is the only place that catches failures
        /// from either insert path, including those after the await in HandleInsertField.
        /// </summary>
        private async void ExecuteInsertFieldCommand(string option)
        {
            try
            {
                // When the document fails the compatibility check, the method returns without
                // inserting anything or showing an error.
                if (!ElriZa.Services.ContentControls.ContentControlUtility.CheckContentControlsCompatibility(_context.CurrentDocument))
                {
                    return;
                }

                // With no table or no field selected, the command does nothing.
                if ((_jsPathsUserControlDataContext.SelectedTable != null)
                    && (_jsPathsUserControlDataContext.SelectedField != null))
                {
                    if (_jsPathsUserControlDataContext.SelectedField.ItemType == ITEMTYPE_FIELD)
                    {
                        await HandleInsertField(option);
                    }
                    else
                    {
                        // Any ItemType other than "Field" is inserted as a column of the selected
                        // table.
                        HandleInsertColumn(option);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                // Every exception from the insert paths ends here. Nothing is rethrown.
                ErrorHandlerUtils.ShowUnexpectedError(ex, "DocPilot", "");
            }
        }

        /// <summary>
        /// The selected item is a column, so its parent supplies the source LocalAlbeRel that
        /// owns the column.
        /// </summary>
        private void HandleInsertColumn(string option)
        {
            // The selected item is a column, so the cast below reads the SourceAlbeRel of its
            // parent. If that source is not a LocalAlbeRel, the cast throws and
            // ExecuteInsertFieldCommand reports the error.
            var leapTable = _jsPathsUserControlDataContext.SelectedTable;
            var albeRel = (LocalAlbeRel)_jsPathsUserControlDataContext.SelectedField.Parent.SourceAlbeRel;
            var fieldName = _jsPathsUserControlDataContext.SelectedField.Name;

            // Only "singlefield" inserts a single matter field. Any other option, such as the
            // repeating choice from the menu, falls to the table-field branch.
            if (option == "singlefield")
            {
                // Uses the column name with LeapValueOps.None, so no value operation is applied to
                // a single column value.
                var fieldInfo = new MatterFieldInfo(leapTable, albeRel, fieldName, Content.Contracts.Models.LeapValueOps.None, _context.CurrentDocument);
                // With option "singlefield", GetContentControlType returns PlainText unless the
                // field info's DataType is "Image", which gives Picture.
                var controlType = GetContentControlType(option, fieldInfo);
                _albeRelCCService.InsertField(_context.CurrentDocument, fieldInfo, controlType, true);
            }
            else
            {
                // The table-field path identifies the table by its Id and passes the column name.
                // Option-based control type selection is not used here.
                var fieldInfo = new TableFieldInfo(_context.CurrentDocument, leapTable.Id, albeRel, fieldName, false);
                _leapTableFieldCCService.InsertTableField(_context.CurrentDocument, fieldInfo);
            }
        }

        /// <summary>
        /// Fields with a LocalAlbeRel source are inserted as matter fields, and PlaceholderField
        /// sources are inserted as placeholders. Any other source type is ignored without an error.
        /// </summary>
        private async Task HandleInsertField(string option)
        {
            // Fields whose source is a LocalAlbeRel are inserted with the matter service.
            // PlaceholderField sources use the placeholder insert.
            if (_jsPathsUserControlDataContext.SelectedField.SourceAlbeRel is LocalAlbeRel)
            {
                var albeRel = (LocalAlbeRel)_jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;
                var leapTable = this._jsPathsUserControlDataContext.SelectedTable;

                // The JsPath is computed only when empty and then stored on the LocalAlbeRel
                // object itself. Later inserts and FindInDocument reuse the cached value.
                if (string.IsNullOrEmpty(albeRel.JsPath))
                {
                    // FileOrder is converted with Convert.ToInt32. A non-numeric value throws here
                    // and is reported by ExecuteInsertFieldCommand.
                    albeRel.JsPath = await ElriZa.Services.CalcSharedService.GetJSPath(
                        leapTable, albeRel, Convert.ToInt32(leapTable.FileOrder),
                        _context.CurrentDocument.Token,
                        false, _context.CurrentDocument.UseRenraRiaServices);
                }

                // The option string is mapped to a value operation, so one field can be inserted
                // as, for example, a date part or an empty/not-empty test.
                var operation = option.GetOperation();
                // An empty field name is passed here, unlike the column path, which passes the
                // column name.
                var fieldInfo = new MatterFieldInfo(leapTable, albeRel, string.Empty, operation, _context.CurrentDocument);
                var controlType = GetContentControlType(option, fieldInfo);

                // In eSignatures mode the chosen control type is not used. A signature field is
                // inserted, and then the e-signature fields are made visible.
                if (this._context.Mode == InsertFieldsMode.eSignatures)
                {
                    _albeRelCCService.InsertSignatureField(_context.CurrentDocument, fieldInfo, true);
                    await ShowESignatureFields();
                }
                else
                {
                    _albeRelCCService.InsertField(_context.CurrentDocument, fieldInfo, controlType, false);
                }
            }
            else if (_jsPathsUserControlDataContext.SelectedField.SourceAlbeRel is PlaceholderField)
            {
                var placeholderField = (PlaceholderField)_jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;
                _albeRelCCService.InsertPlaceholderField(_context.CurrentDocument, placeholderField);
            }
        }

        /// <summary>
        /// Resolves the mediator on each call and sends a visibility request with Visible set to
        /// true. It returns the handler's result, which HandleInsertField discards.
        /// </summary>
        private async Task<bool> ShowESignatureFields()
        {
            var _mediator = ServiceLocator.Resolve<IMediator>();
            var request = new eSignatureFieldVisibilityRequest { Visible = true };
            return await _mediator.Send(
                request);
        }

        private string _SelectedFieldValue;
        /// <summary>
        /// The getter ignores the backing field and recomputes the value on each read. The setter
        /// only stores the value and raises change notification, which makes bindings read the
        /// getter again.
        /// </summary>
        public string SelectedFieldValue
        {
            get { return GetSelectedFieldValue(); }
            set => SetProperty(ref _SelectedFieldValue, value);
        }

        /// <summary>
        /// Besides returning the value, this sets FieldDataType from the selected field. It returns
        /// an empty string when nothing is selected, when a column is selected, or when reading
        /// fails.
        /// </summary>
        private string GetSelectedFieldValue()
        {
            string value = string.Empty;

            try
            {
                if ((_jsPathsUserControlDataContext.SelectedTable != null) && (_jsPathsUserControlDataContext.SelectedField != null))
                {
                    var selectedField = _jsPathsUserControlDataContext.SelectedField;

                    if (selectedField.ItemType == ITEMTYPE_FIELD)
                    {
                        // Only items of type "Field" reach this cast, and they are expected to
                        // carry a LocalAlbeRel. Any other source type throws, and the catch
                        // below turns that into an empty value.
                        var field = (LocalAlbeRel)selectedField.SourceAlbeRel;
                        // The value is read from the current document's matter data, not from the
                        // field definition.
                        value = field.GetValueFromMatter(_context.CurrentDocument);
                        // Stores the raw data type. The FieldDataType getter converts it to a
                        // display name.
                        FieldDataType = field.DataType;
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged only. No dialog is shown, because this runs on every
                // selection change.
                _logger.Error(ex);
            }

            return value;
        }

        /// <summary>
        /// Holds the raw data type string set by GetSelectedFieldValue. The getter maps it through
        /// DataTypeUtil on every read.
        /// </summary>
        private string _FieldDataType;
        public string FieldDataType
        {
            get => DataTypeUtil.GetDataTypeFriendlyName(_FieldDataType);
            set => SetProperty(ref _FieldDataType, value);
        }

        /// <summary>
        /// The "Image" data type wins over any option. After that, a null or empty option gives
        /// PlainText, "richtext" gives RichText, "checkbox" gives CheckBox, and any other string,
        /// such as "singlefield", gives PlainText. All comparisons are exact and case-sensitive.
        /// </summary>
        private ElriZa.Services.ContentControls.ContentControlType GetContentControlType(
            string option, ElriZa.Services.ContentControls.MatterFieldInfo fieldInfo)
        {
            if (fieldInfo.DataType == "Image")
            {
                return ContentControlType.Picture;
            }

            if (string.IsNullOrEmpty(option))
            {
                return ElriZa.Services.ContentControls.ContentControlType.PlainText;
            }
            else
            {
                if (option == "richtext")
                {
                    return ElriZa.Services.ContentControls.ContentControlType.RichText;
                }
                else if (option == "checkbox")
                {
                    return ElriZa.Services.ContentControls.ContentControlType.CheckBox;
                }
                else
                {
                    return ElriZa.Services.ContentControls.ContentControlType.PlainText;
                }
            }
        }

        /// <summary>
        /// The Show* flags below are bound to context menu items and are set only by
        /// ExecuteSetContextMenuVisibilityCommand.
        /// </summary>
        private bool _showInsertField;
        public bool ShowInsertField
        {
            get => _showInsertField;
            set => SetProperty(ref _showInsertField, value);
        }

        private bool _showInsertAsSingleField;
        public bool ShowInsertAsSingleField
        {
            get => _showInsertAsSingleField;
            set => SetProperty(ref _showInsertAsSingleField, value);
        }

        private bool _showInsertAsRepeatingField;
        public bool ShowInsertAsRepeatingField
        {
            get => _showInsertAsRepeatingField;
            set => SetProperty(ref _showInsertAsRepeatingField, value);
        }

        private bool _showInsertFieldAsCheckbox;
        public bool ShowInsertFieldAsCheckbox
        {
            get => _showInsertFieldAsCheckbox;
            set => SetProperty(ref _showInsertFieldAsCheckbox, value);
        }

        private bool _showInsertFieldAsRichText;
        public bool ShowInsertFieldAsRichText
        {
            get => _showInsertFieldAsRichText;
            set => SetProperty(ref _showInsertFieldAsRichText, value);
        }

        private bool _showInsertFieldWithOperation;
        public bool ShowInsertFieldWithOperation
        {
            get => _showInsertFieldWithOperation;
            set => SetProperty(ref _showInsertFieldWithOperation, value);
        }

        private bool _showInsertDateValue;
        public bool ShowInsertDateValue
        {
            get => _showInsertDateValue;
            set => SetProperty(ref _showInsertDateValue, value);
        }

        private bool _showInsertFieldContextMenu;
        public bool ShowInsertFieldContextMenu
        {
            get => _showInsertFieldContextMenu;
            set => SetProperty(ref _showInsertFieldContextMenu, value);
        }

        /// <summary>
        /// Runs before the context menu opens. When either the table or the field selection is
        /// null, no flag is changed, so the flags keep their previous values.
        /// </summary>
        private void ExecuteSetContextMenuVisibilityCommand()
        {
            if ((_jsPathsUserControlDataContext.SelectedTable != null) && (_jsPathsUserControlDataContext.SelectedField != null))
            {
                if (_jsPathsUserControlDataContext.SelectedField != null)
                {
                    this.ShowInsertFieldContextMenu = true;

                    if (_jsPathsUserControlDataContext.SelectedField.ItemType == ITEMTYPE_FIELD)
                    {
                        var field = _jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;

                        // In eSignatures mode the checkbox, rich text, operation and date-part
                        // options are all hidden. Plain insert stays available.
                        var disableBasedOnMode = (_context.Mode == InsertFieldsMode.eSignatures);
                        // Worked cases from these checks: DataType "Boolean" shows checkbox only,
                        // and "Number" shows operations only. "Date" shows operations and date
                        // parts. Any type containing "Text" (a case-sensitive Contains) shows rich
                        // text and operations.
                        this.ShowInsertFieldAsCheckbox = !disableBasedOnMode && field.DataType == "Boolean";
                        this.ShowInsertFieldAsRichText = !disableBasedOnMode && field.DataType != null && field.DataType.Contains("Text");
                        this.ShowInsertFieldWithOperation = !disableBasedOnMode && ((field.DataType == "Number") || (field.DataType != null && field.DataType.Contains("Text")) || (field.DataType == "Date"));
                        this.ShowInsertDateValue = !disableBasedOnMode && (field.DataType == "Date");
                        // Fields offer plain insert. Single and repeating insert are column-only
                        // choices.
                        this.ShowInsertField = true;
                        this.ShowInsertAsRepeatingField = false;
                        this.ShowInsertAsSingleField = false;
                    }
                    else
                    {
                        // Columns offer only single and repeating insert, which HandleInsertColumn
                        // maps to a matter field or a table field.
                        this.ShowInsertField = false;
                        this.ShowInsertAsRepeatingField = true;
                        this.ShowInsertAsSingleField = true;
                        this.ShowInsertDateValue = false;
                        this.ShowInsertFieldAsCheckbox = false;
                        this.ShowInsertFieldAsRichText = false;
                        this.ShowInsertFieldWithOperation = false;
                    }
                }
                else
                {
                    this.ShowInsertFieldContextMenu = false;
                    this.ShowInsertFieldAsCheckbox = false;
                    this.ShowInsertFieldAsRichText = false;
                    this.ShowInsertFieldWithOperation = false;
                    this.ShowInsertAsRepeatingField = false;
                    this.ShowInsertDateValue = false;
                }
            }
        }

        /// <summary>
        /// Assigning through the setter raises PropertyChanged only when the new value differs from
        /// the last stored one. FieldDataType is updated as a side effect of the call.
        /// </summary>
        private void ExecuteSelectedFieldChangedCommand()
        {
            this.SelectedFieldValue = GetSelectedFieldValue();
        }

        /// <summary>
        /// Returns the search text and the matches to the caller. The result stays empty when there
        /// is no selection or the selected item has no source.
        /// </summary>
        public ElriZa.Services.ContentControls.FindInDocumentResult FindInDocument()
        {
            ElriZa.Services.ContentControls.FindInDocumentResult result
                = new ElriZa.Services.ContentControls.FindInDocumentResult();

            if (_jsPathsUserControlDataContext.SelectedTable != null
                && _jsPathsUserControlDataContext.SelectedField != null)
            {
                var selectedField = _jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;

                if (selectedField != null)
                {
                    // A LocalAlbeRel is searched by its JsPath, which HandleInsertField fills in
                    // when it is empty.
                    if (selectedField is LocalAlbeRel)
                    {
                        string searchText = ((LocalAlbeRel)selectedField).JsPath;
                        result.SearchText = searchText;
                        result.SearchResults = _contentControlSearchService.Search(_context.CurrentDocument, searchText, true);
                    }
                    else
                    {
                        // Other sources are searched by a title built from the table's DocName and
                        // FileOrder and the field's DocName.
                        string searchText = ElriZa.Services.ContentControls.ContentControlUtility.GetContentControlTitle(
                            _jsPathsUserControlDataContext.SelectedTable.DocName, _jsPathsUserControlDataContext.SelectedTable.FileOrder,
                            selectedField.DocName);

                        result.SearchText = searchText;
                        result.SearchResults = _contentControlSearchService.Search(_context.CurrentDocument, searchText, true);
                    }

                    // When there is at least one match, only the first is selected in the Word
                    // document, while all matches stay in the result. With no match, an
                    // information box titled with the application name is shown instead.
                    if (result.SearchResults.Count > 0)
                    {
                        ElriZaContentInterop.ContentControlUtils.SelectContentControl(_context.CurrentDocument.WordDocument, result.SearchResults.First().Field);
                    }
                    else
                    {
                        CustomMessageBoxWindow.ShowCustomMessageBox(
                            new CustomMessageBoxInput
                            {
                                WindowTitle = _applicationName,
                                Message = LocalisationUtils.GetResource("customMessageBox_NoFieldsFound_Message"),
                                Button = CustomMessageBoxButton.OK,
                                Icon = MessageBoxImage.Information
                            });
                    }
                }
            }

            return result;
        }
    }
}
