/*
 * Backs a bookmark-fields panel that lets the user insert a bookmark for a matter field into the
 * current document, find an existing one, and see the field's current value. It wraps a
 * JSPathsUserControlViewModel built from the injected IContext; that child holds the tables,
 * fields and current selection. Every command reads SelectedTable and SelectedField from the child
 * when it executes. Insert and find both describe the selection as a MatterFieldInfo and pass it
 * to a service resolved from ServiceLocator. Labels are loaded from localisation resources once,
 * during construction.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Services.BookmarkField;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.BookmarkFields
{
    public class BookmarkFieldsUserControlViewModel : BindableBase
    {
        #region Data Members

        /// <summary>
        /// Only a selection whose ItemType equals this value produces a displayed value; any other
        /// item type gives an empty string.
        /// </summary>
        private const string ITEMTYPE_FIELD = "Field";


        private readonly ILogger _logger;
        private readonly IContext _context;
        /// <summary>
        /// This field is replaced only through the property setter, which raises change
        /// notification. The expand and collapse commands dereference it when they run, so they
        /// follow any replacement.
        /// </summary>
        private JSPathsUserControlViewModel _jsPathsUserControlDataContext;
        private readonly string _applicationName;

        #endregion

        #region Properties

        #region Data Context

        public JSPathsUserControlViewModel JSPathsUserControlDataContext
        {
            get { return _jsPathsUserControlDataContext; }
            set { SetProperty(ref _jsPathsUserControlDataContext, value); }
        }

        #endregion

        #region Commands

        public DelegateCommand<string> InsertFieldCommand { get; private set; }
        public DelegateCommand SelectedFieldChangedCommand { get; private set; }
        public DelegateCommand ExpandAllCommand { get; private set; }
        public DelegateCommand CollapseAllCommand { get; private set; }
        public DelegateCommand FindInDocumentCommand { get; private set; }

        #endregion

        #region Localisation Resources

        public string TitleResource
        {
            get { return _titleResource; }
            set { SetProperty(ref _titleResource, value); }
        }

        public string ExpandAllResource
        {
            get { return _expandAllResource; }
            set { SetProperty(ref _expandAllResource, value); }
        }

        public string CollapseAllResource
        {
            get { return _collapseAllResource; }
            set { SetProperty(ref _collapseAllResource, value); }
        }

        public string InsertBookmarkFieldResource
        {
            get { return _insertBookmarkFieldResource; }
            set { SetProperty(ref _insertBookmarkFieldResource, value); }
        }

        public string FindInDocumentResource
        {
            get { return _findInDocumentResource; }
            set { SetProperty(ref _findInDocumentResource, value); }
        }

        #endregion

        #region Field

        private string _titleResource;
        private string _expandAllResource;
        private string _collapseAllResource;
        private string _insertBookmarkFieldResource;
        private string _findInDocumentResource;
        private string _SelectedFieldValue;

        /// <summary>
        /// Returns an empty string when no table or field is selected, when the item is not a
        /// field, or when reading fails. A failure, including a SourceAlbeRel that is not a
        /// LocalAlbeRel, is logged and swallowed, so the bound view never sees an exception.
        /// </summary>
        private string GetSelectedFieldValue()
        {
            string _value = string.Empty;
            try
            {
                if (_jsPathsUserControlDataContext.SelectedTable != null &&
                    _jsPathsUserControlDataContext.SelectedField != null)
                {
                    var _field = _jsPathsUserControlDataContext.SelectedField;
                    if (_field.ItemType == ITEMTYPE_FIELD)
                    {
                        _value = ((LocalAlbeRel) _field.SourceAlbeRel).GetValueFromMatter(_context.CurrentDocument);
                    }
                }
            }
            catch (Exception _ex)
            {
                _logger.Error(_ex);
            }
            return _value;
        }

        /// <summary>
        /// The getter ignores the backing field and reads from the document on every call. The
        /// setter exists so that an assignment raises PropertyChanged and makes the binding read
        /// the getter again. SetProperty compares against the stored value: if field A showed "x"
        /// and field B also gives "x", no notification is raised, and the getter would return "x"
        /// anyway.
        /// </summary>
        public string SelectedFieldValue
        {
            get { return GetSelectedFieldValue(); }
            set { SetProperty(ref _SelectedFieldValue, value); }
        }

        #endregion

        #region Show Bookmark Field Controls

        private bool _showFindInDocument;

        public bool ShowFindInDocument
        {
            get { return _showFindInDocument; }
            set { SetProperty(ref _showFindInDocument, value); }
        }

        #endregion

        #endregion

        #region Constructor

        /// <summary>
        /// _context has to be assigned before Init, because Init reads the document, mode and
        /// content-development flag from it to build the child view model.
        /// </summary>
        public BookmarkFieldsUserControlViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _logger = LoggerFactory.Create<BookmarkFieldsUserControlViewModel>();
            _context = context;
            var _appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = _appMetaOptions.ApplicationName;
            Init();
            InitCommands();
        }

        #endregion

        #region Init

        private void InitCommands()
        {
            InsertFieldCommand = new DelegateCommand<string>(ExecuteInsertFieldCommand);
            SelectedFieldChangedCommand = new DelegateCommand(ExecuteSelectedFieldChangedCommand);
            ExpandAllCommand = new DelegateCommand(() => _jsPathsUserControlDataContext.ExpandAllCommand.Execute());
            CollapseAllCommand = new DelegateCommand(() => _jsPathsUserControlDataContext.CollapseAllCommand.Execute());
            FindInDocumentCommand = new DelegateCommand(ExecuteFindInDocumentCommand);
        }

        /// <summary>
        /// This is async void because it is a command target. The try/catch stops any exception,
        /// including one rethrown at the awaited insert, from escaping; the exception is logged and
        /// reported through ErrorHandlerUtils.
        /// </summary>
        private async void ExecuteInsertFieldCommand(string option)
        {
            try
            {
                var _currentLeapTable = _jsPathsUserControlDataContext.SelectedTable;
                var _parent =
                    (LocalAlbeRel) _jsPathsUserControlDataContext.SelectedField.Parent.SourceAlbeRel;
                // When the document's content controls fail the compatibility check, the command
                // ends quietly with no message.
                if (ElriZa.Services.ContentControls.ContentControlUtility.CheckContentControlsCompatibility(_context.CurrentDocument))
                {
                    if (_jsPathsUserControlDataContext.SelectedTable != null &&
                        _jsPathsUserControlDataContext.SelectedField != null)
                    {
                        var _selectedItem = _jsPathsUserControlDataContext.SelectedField;
                        await HandleInsertField(option);
                    }
                }
            }
            catch (Exception _ex)
            {
                _logger.Error(_ex);
                ErrorHandlerUtils.ShowUnexpectedError(_ex);
            }
        }

        private async Task HandleInsertField(string option)
        {
            var _localField = (LocalAlbeRel) _jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;
            var _localLeapTable = _jsPathsUserControlDataContext.SelectedTable;
            var _bookmarkFieldService = ServiceLocator.Resolve<IAlbeRelBookmarkService>();
            // The selected field is described with an empty value and the equals operator. This is
            // the same shape the find command searches with, so insert and find describe the
            // selection identically.
            var _albeRelInfo = new MatterFieldInfo(_localLeapTable, _localField, string.Empty,
                ElriZa.Content.Contracts.Models.LeapValueOps.EqualsOp, _context.CurrentDocument);
            _bookmarkFieldService.InsertBookmark(_context.CurrentDocument, _albeRelInfo);
        }


        private void Init()
        {
            // The child receives a copy of the context's flags and document reference taken at
            // this moment. This view model's own commands, by contrast, read
            // _context.CurrentDocument afresh each time.
            JSPathsUserControlDataContext = new JSPathsUserControlViewModel(new JSPathUserControlInputContract()
            {
                ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
                Mode = _context.Mode,
                DocumentInfo = _context.CurrentDocument
            });
            SetLocalisationResources();
        }

        #endregion

        #region Localisation

        /// <summary>
        /// The labels are read once, so switching language later does not update them unless this
        /// method runs again.
        /// </summary>
        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("bookmarkFieldsUserControl_Title");
            ExpandAllResource = LocalisationUtils.GetResource("bookmarkFieldsUserControl_JSPathsContextMenu_ExpandAll_Label");
            CollapseAllResource = LocalisationUtils.GetResource("bookmarkFieldsUserControl_JSPathsContextMenu_CollapseAll_Label");
            InsertBookmarkFieldResource = LocalisationUtils.GetResource("bookmarkFieldsUserControl_JSPathsContextMenu_InsertBookmarkField_Label");
            FindInDocumentResource = LocalisationUtils.GetResource("bookmarkFieldsUserControl_JSPathsContextMenu_FindInDocument_Label");
        }

        #endregion

        #region Selected Field

        private void ExecuteSelectedFieldChangedCommand()
        {
            // Assigning through the setter is what raises PropertyChanged; the view then reads the
            // getter, which computes the value again.
            SelectedFieldValue = GetSelectedFieldValue();
        }

        #endregion

        #region Justified Search

        /// <summary>
        /// Search for the selected field's bookmark in document
        /// </summary>
        private void ExecuteFindInDocumentCommand()
        {
            var _field = (LocalAlbeRel) _jsPathsUserControlDataContext.SelectedField.SourceAlbeRel;
            var _localLeapTable = _jsPathsUserControlDataContext.SelectedTable;
            var _bookmarkFieldSearchService = ServiceLocator.Resolve<IBookmarkFieldSearchService>();
            var _matterFieldInfo = new MatterFieldInfo(_localLeapTable, _field, string.Empty, ElriZa.Content.Contracts.Models.LeapValueOps.EqualsOp,
                _context.CurrentDocument);
            var _foundBookmark = _bookmarkFieldSearchService.FindBookmarkInDocument(_context.CurrentDocument, _matterFieldInfo);
            
            // A found bookmark is shown by selecting its range in the document. Otherwise an
            // informational Yes/No box reports that it was not found, and the answer is not used.
            if (_foundBookmark != null)
            {
                _foundBookmark.Range.Select();
            }
            else
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = _applicationName,
                    Message = LocalisationUtils.GetResource("customMessageBox_BookmarkNotFound_Message"),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Information
                });
            }
        }


        #endregion
    }
}
