/*
 * Drives the fields panel: it builds a JSPaths view model from the shared context and answers the
 * commands that insert the selected field into the workbook, read the selected field's current
 * value, and set which insertion options the context menu shows. The table and field selection
 * lives in the JSPaths view model, and every command checks that both are set before doing
 * anything. Apart from the context, services come from ServiceLocator, not from the constructor.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Robin.ExcelFields
{
    public partial class ExcelFieldsUserControlViewModel : BindableBase
    {
        /// <summary>
        /// A value is read from the matter only for selected items whose ItemType equals this
        /// value.
        /// </summary>
        private const string ITEMTYPE_FIELD = "Field";

        #region Private Fields
        private readonly ILogger _logger;
        private readonly IContentControlSearchService _contentControlSearchService;
        private readonly string _applicationName;
        private string _title;

        private readonly IContext _context;
        #endregion

        #region Private Properties

        /// <summary>
        /// The JSPaths view model that owns table and field selection; Init creates it and every
        /// command reads it.
        /// </summary>
        private JSPathsUserControlViewModel _jsPathsUserControlDataContext;

        /// <summary>
        /// Only the SelectedFieldValue setter writes this, to raise change notification; the getter
        /// computes the value again and does not read it.
        /// </summary>
        private string _SelectedFieldValue;

        /// <summary>
        /// Context-menu visibility flags; all stay hidden until
        /// ExecuteSetContextMenuVisibilityCommand evaluates a selection.
        /// </summary>
        private bool _showInsertFieldAsCheckbox = false;
        private bool _showInsertFieldAsRichText = false;
        private bool _showInsertFieldWithOperation = false;
        private bool _showInsertFieldContextMenu = false;

        #endregion

        #region View Properties
        public DelegateCommand<string> InsertFieldCommand { get; private set; }
        public DelegateCommand SetContextMenuVisibilityCommand { get; private set; }
        public DelegateCommand SelectedFieldChangedCommand { get; private set; }

        #endregion        

        #region Constructors
        /// <summary>
        /// Init runs here and reads the context, so the context must already hold the mapped input
        /// when this view model is built.
        /// </summary>
        public ExcelFieldsUserControlViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _logger = LoggerFactory.Create<ExcelFieldsUserControlViewModel>();

            _context = context;

            // These services are resolved during construction, so they must be registered before
            // this view model is created.
            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;

            _contentControlSearchService = ServiceLocator.Resolve<IContentControlSearchService>();
            _albeRelCCService = ServiceLocator.Resolve<IAlbeRelContentControlService>();
            _leapTableFieldCCService = ServiceLocator.Resolve<ILeapTableFieldContentControlService>();

            InsertFieldCommand = new DelegateCommand<string>(ExecuteInsertFieldCommand);
            SetContextMenuVisibilityCommand = new DelegateCommand(ExecuteSetContextMenuVisibilityCommand);
            SelectedFieldChangedCommand = new DelegateCommand(ExecuteSelectedFieldChangedCommand);

            Init();
        }

        private void Init()
        {
            var jsPathUserControlData = new JSPathUserControlInputContract()
            {
                ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
                Mode = _context.Mode,
                DocumentInfo = _context.CurrentDocument
            };
            JSPathsUserControlDataContext = new JSPathsUserControlViewModel(jsPathUserControlData);
            // Title is "eSignatures" in eSignature mode and "Fields" in every other mode.
            Title = _context.Mode == InsertFieldsMode.eSignature ? "eSignatures" : "Fields";
        }
        #endregion

        #region Public Views Properties

        public string Title
        {
            get
            {
                return _title;
            }
            set
            {
                SetProperty(ref _title, value);
            }
        }

        public JSPathsUserControlViewModel JSPathsUserControlDataContext
        {
            get
            {
                return _jsPathsUserControlDataContext;
            }
            set
            {
                SetProperty(ref _jsPathsUserControlDataContext, value);
            }
        }
        #endregion    
        /// <summary>
        /// The JSPaths view model owns the selection, so this only forwards the class name to it.
        /// </summary>
        public void SetSelectedTable(string tableClassName)
        {
            _jsPathsUserControlDataContext.SelectTable(tableClassName);
        }

        /// <summary>
        /// Does nothing unless both a table and a field are selected. Any failure, including a
        /// selected field whose source is not a LocalAlbeRel, is logged and shown to the user
        /// instead of propagating.
        /// </summary>
        private void ExecuteInsertFieldCommand(string option)
        {
            try
            {
                if (_jsPathsUserControlDataContext.SelectedTable != null && _jsPathsUserControlDataContext.SelectedField != null)
                {
                    // A hard cast: a source of any other type throws here, before any service is
                    // resolved.
                    var fieldInfo = (LocalAlbeRel)_jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;
                    var table = _jsPathsUserControlDataContext.SelectedTable;

                    // The service is resolved on each insert and gets the table, the field and the
                    // current workbook.
                    var captionTable = ServiceLocator.Resolve<IExcelCustomXmlService>();
                    captionTable.InsertField(table, fieldInfo, _context.CurrentDocument);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "");
            }
        }

        /// <summary>
        /// Each read calls GetSelectedFieldValue and can reach the matter again; the setter only
        /// raises change notification so that bindings read the getter again.
        /// </summary>
        public string SelectedFieldValue
        {
            get { return GetSelectedFieldValue(); }
            set { SetProperty(ref _SelectedFieldValue, value); }
        }

        /// <summary>
        /// Returns an empty string when no table or field is selected, when the item is not a
        /// Field, or when reading fails; failures are logged but not shown to the user.
        /// </summary>
        private string GetSelectedFieldValue()
        {
            var inputFieldvalue = string.Empty;
            try
            {
                if (_jsPathsUserControlDataContext.SelectedTable != null && _jsPathsUserControlDataContext.SelectedField != null)
                {
                    var selectedFieldInfo = _jsPathsUserControlDataContext.SelectedField;
                    if (selectedFieldInfo.ItemType == ITEMTYPE_FIELD)
                    {
                        LocalAlbeRel localAlbeRel = (LocalAlbeRel)selectedFieldInfo.SourceAlbeRel;
                        // The session id and the token both come from the current workbook.
                        ValbeLio.Api.Model.SessionContext context = new ValbeLio.Api.Model.SessionContext { SessionId = _context.CurrentDocument.SessionId };
                        inputFieldvalue = localAlbeRel.GetValueFromMatter(context, _context.CurrentDocument.Token, false);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
            }
            return inputFieldvalue;
        }

        /// <summary>
        /// An Image field always gives Picture, whatever the option; "richtext" and "checkbox" give
        /// their own kinds, and empty, null or any other option gives PlainText. Example: option
        /// "checkbox" with DataType "Image" gives Picture.
        /// </summary>
        private ContentControlType GetContentControlType(string option, MatterFieldInfo fieldInfo)
        {
            if (fieldInfo.DataType == "Image")
                return ContentControlType.Picture;
            if (string.IsNullOrEmpty(option))
                return ContentControlType.PlainText;
            else
            {
                if (option == "richtext")
                    return ContentControlType.RichText;
                if (option == "checkbox")
                    return ContentControlType.CheckBox;
            }
            return ContentControlType.PlainText;
        }

        /// <summary>
        /// "isempty" and "isnotempty" map to their operations; empty, null or any other option
        /// gives None. Matching is case-sensitive, so "IsEmpty" gives None.
        /// </summary>
        private LeapValueOps GetOperation(string option)
        {
            if (string.IsNullOrEmpty(option))
                return LeapValueOps.None;
            else
            {
                if (option == "isempty")
                    return LeapValueOps.IsEmpty;
                if (option == "isnotempty")
                    return LeapValueOps.IsNotEmpty;
            }
            return LeapValueOps.None;
        }

        public bool ShowInsertFieldAsCheckbox
        {
            get { return _showInsertFieldAsCheckbox; }
            set { SetProperty(ref _showInsertFieldAsCheckbox, value); }
        }

        public bool ShowInsertFieldAsRichText
        {
            get { return _showInsertFieldAsRichText; }
            set { SetProperty(ref _showInsertFieldAsRichText, value); }
        }

        public bool ShowInsertFieldWithOperation
        {
            get { return _showInsertFieldWithOperation; }
            set { SetProperty(ref _showInsertFieldWithOperation, value); }
        }

        public bool ShowInsertFieldContextMenu
        {
            get { return _showInsertFieldContextMenu; }
            set { SetProperty(ref _showInsertFieldContextMenu, value); }
        }

        /// <summary>
        /// If no table or field is selected, the flags keep their earlier values; only a selection
        /// whose source is null hides all of them.
        /// </summary>
        private void ExecuteSetContextMenuVisibilityCommand()
        {
            if (_jsPathsUserControlDataContext.SelectedTable != null && _jsPathsUserControlDataContext.SelectedField != null)
            {
                var fieldInfo = _jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;
                // True only in eSignature mode; there the three option items are hidden while the
                // menu itself still shows.
                bool isContentDevelopment = _context.Mode == InsertFieldsMode.eSignature;

                if (fieldInfo != null)
                {
                    ShowInsertFieldContextMenu = true;

                    // Example outside eSignature mode: DataType "Text" shows rich text and
                    // operation but not checkbox, "Boolean" shows only checkbox, and "Date" shows
                    // only operation. Both comparisons are case-sensitive.
                    ShowInsertFieldAsCheckbox = !isContentDevelopment && fieldInfo.DataType == "Boolean";
                    ShowInsertFieldAsRichText = !isContentDevelopment && fieldInfo.DataType.Contains("Text");
                    ShowInsertFieldWithOperation = !isContentDevelopment && (fieldInfo.DataType == "Number" || fieldInfo.DataType.Contains("Text") || fieldInfo.DataType == "Date");

                }
                else
                {
                    ShowInsertFieldContextMenu = false;
                    ShowInsertFieldAsCheckbox = false;
                    ShowInsertFieldAsRichText = false;
                    ShowInsertFieldWithOperation = false;
                }
            }
        }

        /// <summary>
        /// Assigning through the property raises change notification when the value differs from
        /// the last one set, and the view then reads the getter, which computes the value again.
        /// </summary>
        private void ExecuteSelectedFieldChangedCommand()
        {
            SelectedFieldValue = GetSelectedFieldValue();
        }
    }
}
