/*
 * Backs a WPF list of the document's calculations. Loading them and building the document services
 * waits for LoadedCommand, so any command that uses those services needs that command to have run
 * first. The items come from the Word document's custom data, and hidden ones are left out. They
 * are shown through a collection view that SearchText filters. Context-menu commands insert a
 * calculation as a content control, copy or paste it with its dependencies through the clipboard
 * as JSON, duplicate it or delete it. Edit and find are passed on to subscribers through events,
 * and CalculationsCollectionChanged reports every load, delete, duplicate or paste.
 */
#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Robin.Calculations;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Robin.OverwriteOrDuplicate;
using ElriZa.Robin.Questions;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using Prism.Commands;
using Prism.Mvvm;
using IContext = ElriZa.Robin.Calculations.IContext;

#endregion

namespace ElriZa.Robin.Common.FunctionsList
{
    public partial class FunctionsListUserControlViewModel : BindableBase
    {
        private readonly ILogger _logger;
        /// <summary>
        /// This and the other non-readonly service fields are assigned in InitData, so they stay
        /// null until LoadedCommand runs.
        /// </summary>
        private ILeapAskService _leapAskService;
        private ILeapFunctionService _leapFunctionService;
        private readonly IContext _context;
        private IDocumentCalculationSessionService _documentCalculationSessionService;
        private readonly IUIApplicationFacadeService _uiApplicationFacadeService;
        /// <summary>
        /// The same format name is used to write, detect and read clipboard data, so Copy, Paste
        /// and SetPasteMenuVisibility only see each other's payloads.
        /// </summary>
        private readonly string _clipboardDataFormat;
        /// <summary>
        /// Rebuilt each time Calculations is replaced, because the default view belongs to one
        /// collection instance.
        /// </summary>
        private ICollectionView _itemsView;
        private IDependenciesService _dependenciesService;
        private ObservableCollection<LeapFunctionModel> _calculations;
        private LeapFunctionModel _selectedFunction;
        /// <summary>
        /// Starts as an empty list so Copy and Delete can use it before the view supplies a
        /// selection.
        /// </summary>
        private IList<LeapFunctionModel> _selectedFunctions;
        private bool _singleItemSelected;
        private Visibility _pasteVisibility;
        /// <summary>
        /// Starts empty; IndexOf with an empty string returns 0, so every item passes FilterItem
        /// until the user types.
        /// </summary>
        private string _searchText;

        /// <summary>
        /// Menu labels, read once from localisation in the constructor and bound by the view.
        /// </summary>
        private string _insertAsFieldResource;
        private string _insertAsRichTextFieldResource;
        private string _insertAsCheckboxResource;
        private string _insertAsTrueIfBlankResource;
        private string _insertAsTrueIfNotBlankResource;
        private string _copyResource;
        private string _pasteResource;
        private string _duplicateResource;
        private string _editResource;
        private string _deleteResource;
        private string _findInDocumentResource;
        private string _multiSelectTreeViewPasteResource;

        /// <summary>
        /// Each insert command takes the clicked item and differs only in the checkbox, rich-text
        /// and value-operation arguments passed to CreateAlbeRelFromFunction.
        /// </summary>
        public DelegateCommand<LeapFunctionModel> InsertAsFieldCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> InsertAsIsEmptyCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> InsertAsIsNotEmptyCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> InsertAsRichTextCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> InsertAsCheckboxCommand { get; private set; }

        public DelegateCommand CopyCommand { get; private set; }

        public DelegateCommand PasteCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> DuplicateCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> DeleteCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> EditCommand { get; private set; }

        public DelegateCommand<LeapFunctionModel> FindInDocumentCommand { get; private set; }

        public DelegateCommand LoadedCommand { get; private set; }

        /// <summary>
        /// Raised with this view model as sender and null args after loading, deleting, duplicating
        /// or pasting.
        /// </summary>
        public event EventHandler CalculationsCollectionChanged;

        /// <summary>
        /// Raised with the edited model as sender, after SelectedFunction has been set to it.
        /// </summary>
        public event EventHandler EditCalculationEvent;

        public event EventHandler FindInDocumentEvent;

        /// <summary>
        /// Only setup that needs no open document happens here; document-bound services wait for
        /// InitData.
        /// </summary>
        public FunctionsListUserControlViewModel(IContext context)
        {
            _selectedFunctions = new List<LeapFunctionModel>();
            _pasteVisibility = Visibility.Collapsed;
            _searchText = string.Empty;
            _logger = LoggerFactory.Create<FunctionsListUserControlViewModel>();
            _context = context;
            _clipboardDataFormat = XmlConverterFactory.LeapFunctionsConfig.ElementName;
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            _uiApplicationFacadeService = new UIApplicationFacadeService();

            // Commands are created before the labels are set, and both are done before any binding
            // reads them.
            InitCommands();
            SetLocalisationResources();
        }

        public ObservableCollection<LeapFunctionModel> Calculations
        {
            get => _calculations;
            set
            {
                // SetProperty returns true only when a different collection instance is assigned,
                // and only then is the filter attached to that collection's default view.
                if (SetProperty(ref _calculations, value))
                {
                    _itemsView = CollectionViewSource.GetDefaultView(Calculations);
                    _itemsView.Filter = a => FilterItem((LeapFunctionModel)a);
                    RaisePropertyChanged();
                }
            }
        }
        /// <summary>
        /// Case-insensitive substring match on the name; for example, the search text "tax" keeps a
        /// calculation named "TotalTax".
        /// </summary>
        private bool FilterItem(LeapFunctionModel item)
        {
            return item.SourceLeapFunction.Name.IndexOf(_searchText,
                StringComparison.InvariantCultureIgnoreCase) != -1;
        }

        public LeapFunctionModel SelectedFunction
        {
            get => _selectedFunction;
            set => SetProperty(ref _selectedFunction, value);
        }

        public IList<LeapFunctionModel> SelectedFunctions
        {
            get => _selectedFunctions;
            set
            {
                SetProperty(ref _selectedFunctions, value);
                // A null list gives null == 1, which is false, so SingleItemSelected is true only
                // for exactly one item.
                SingleItemSelected = _selectedFunctions?.Count == 1;
            }
        }

        public bool SingleItemSelected
        {
            get => _singleItemSelected;
            set => SetProperty(ref _singleItemSelected, value);
        }

        public Visibility PasteVisibility
        {
            get => _pasteVisibility;
            set => SetProperty(ref _pasteVisibility, value);
        }

        /// <summary>
        /// Reflects the clipboard only at the moment of the call; later clipboard changes show up
        /// only after it is called again.
        /// </summary>
        public void SetPasteMenuVisibility()
        {
            if (Clipboard.ContainsData(_clipboardDataFormat))
            {
                PasteVisibility = Visibility.Visible;
            }
            else
            {
                PasteVisibility = Visibility.Collapsed;
            }
        }
        public string SearchText
        {
            get => _searchText;
            set
            {
                // The view is refreshed only when the text actually changes; before the first load
                // _itemsView is null and the refresh is skipped.
                if (SetProperty(ref _searchText, value))
                {
                    _itemsView?.Refresh();
                }
            }
        }

        public string InsertAsFieldResource
        {
            get => _insertAsFieldResource;
            set => SetProperty(ref _insertAsFieldResource, value);
        }

        public string InsertAsRichTextFieldResource
        {
            get => _insertAsRichTextFieldResource;
            set => SetProperty(ref _insertAsRichTextFieldResource, value);
        }

        public string InsertAsCheckboxResource
        {
            get => _insertAsCheckboxResource;
            set => SetProperty(ref _insertAsCheckboxResource, value);
        }

        public string InsertAsTrueIfBlankResource
        {
            get => _insertAsTrueIfBlankResource;
            set => SetProperty(ref _insertAsTrueIfBlankResource, value);
        }

        public string InsertAsTrueIfNotBlankResource
        {
            get => _insertAsTrueIfNotBlankResource;
            set => SetProperty(ref _insertAsTrueIfNotBlankResource, value);
        }

        public string CopyResource
        {
            get => _copyResource;
            set => SetProperty(ref _copyResource, value);
        }

        public string PasteResource
        {
            get => _pasteResource;
            set => SetProperty(ref _pasteResource, value);
        }

        public string DuplicateResource
        {
            get => _duplicateResource;
            set => SetProperty(ref _duplicateResource, value);
        }

        public string EditResource
        {
            get => _editResource;
            set => SetProperty(ref _editResource, value);
        }

        public string DeleteResource
        {
            get => _deleteResource;
            set => SetProperty(ref _deleteResource, value);
        }

        public string FindInDocumentResource
        {
            get => _findInDocumentResource;
            set => SetProperty(ref _findInDocumentResource, value);
        }

        public string MultiSelectTreeViewPasteResource
        {
            get => _multiSelectTreeViewPasteResource;
            set => SetProperty(ref _multiSelectTreeViewPasteResource, value);
        }

        /// <summary>
        /// Reads 0 before the list is loaded.
        /// </summary>
        public int FunctionsCount { get => Calculations?.Count ?? 0; }

        /// <summary>
        /// The ask service and the function service share one data store built over the current
        /// Word document, so the dependency and session services built from them work on the same
        /// data.
        /// </summary>
        private void InitData()
        {
            var wordDocumentDataStore = new WordDocumentDataStore(_context.CurrentDocument.WordDocument);
            _leapAskService = CustomXmlServiceFactory.CreateLeapAskService(wordDocumentDataStore);
            _leapFunctionService = CustomXmlServiceFactory.CreateLeapFunctionService(wordDocumentDataStore);
            _documentCalculationSessionService = new DocumentCalculationSessionService(_context.CurrentDocument,
                _leapFunctionService);
            _dependenciesService = new DependenciesService(_leapAskService, _leapFunctionService);
            // Replacing Calculations here also attaches the search filter through the property
            // setter.
            RefreshCalculationsList();
            RaiseCalculationCollectionChangedEvent();
        }

        private void InitCommands()
        {
            InsertAsFieldCommand = new DelegateCommand<LeapFunctionModel>(ExecuteInsertAsFieldCommand);
            InsertAsIsEmptyCommand = new DelegateCommand<LeapFunctionModel>(ExecuteInsertAsIsEmptyCommand);
            InsertAsIsNotEmptyCommand = new DelegateCommand<LeapFunctionModel>(ExecuteInsertAsIsNotEmptyCommand);
            InsertAsRichTextCommand = new DelegateCommand<LeapFunctionModel>(ExecuteInsertAsRichTextCommand);
            InsertAsCheckboxCommand = new DelegateCommand<LeapFunctionModel>(ExecuteInsertAsCheckboxCommand);
            CopyCommand = new DelegateCommand(ExecuteCopyCommand);
            PasteCommand = new DelegateCommand(ExecutePasteCommand);
            DuplicateCommand = new DelegateCommand<LeapFunctionModel>(ExecuteDuplicateCommand);
            DeleteCommand = new DelegateCommand<LeapFunctionModel>(ExecuteDeleteCommand);
            EditCommand = new DelegateCommand<LeapFunctionModel>(ExecuteEditCommand);
            FindInDocumentCommand = new DelegateCommand<LeapFunctionModel>(ExecuteFindInDocumentCommand);

            LoadedCommand = new DelegateCommand(ExecuteLoadedCommand);
        }

        private void SetLocalisationResources()
        {
            InsertAsFieldResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_InsertAsField_Label");
            InsertAsRichTextFieldResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_InsertAsRichTextField_Label");
            InsertAsCheckboxResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_InsertAsCheckbox_Label");
            InsertAsTrueIfBlankResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_InsertAsTrueIfBlank_Label");
            InsertAsTrueIfNotBlankResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_InsertAsTrueIfNotBlank_Label");
            CopyResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_Copy_Label");
            PasteResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_Paste_Label");
            DuplicateResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_Duplicate_Label");
            EditResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_Edit_Label");
            DeleteResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_Delete_Label");
            FindInDocumentResource = LocalisationUtils.GetResource("functionsListUserControl_TreeItemContextMenu_FindInDocument_Label");
            MultiSelectTreeViewPasteResource = LocalisationUtils.GetResource("functionsListUserControl_MulitSelectTreeViewContextMenu_Paste_Label");
        }

        private void ExecuteLoadedCommand()
        {
            InitData();
        }

        /// <summary>
        /// Reads the stored functions again and wraps each visible one in a new model. Model
        /// instances held elsewhere, such as SelectedFunction, then no longer belong to the list.
        /// </summary>
        public void RefreshCalculationsList()
        {
            var leapFunctions = _leapFunctionService.getFunctions();
            Calculations = new ObservableCollection<LeapFunctionModel>(leapFunctions.Where(a => !a.IsHidden).Select(a => new LeapFunctionModel(a)));
        }

        /// <summary>
        /// Plain field: not a checkbox, not rich text, no value operation.
        /// </summary>
        private void ExecuteInsertAsFieldCommand(LeapFunctionModel leapFunctionModel)
        {
            CreateAlbeRelFromFunction(leapFunctionModel.SourceLeapFunction, false, false, LeapValueOps.None);
        }

        /// <summary>
        /// Inserts the field with the IsEmpty operation; the menu label for it is the "true if
        /// blank" resource.
        /// </summary>
        private void ExecuteInsertAsIsEmptyCommand(LeapFunctionModel leapFunctionModel)
        {
            CreateAlbeRelFromFunction(leapFunctionModel.SourceLeapFunction, false, false, LeapValueOps.IsEmpty);
        }

        private void ExecuteInsertAsIsNotEmptyCommand(LeapFunctionModel leapFunctionModel)
        {
            CreateAlbeRelFromFunction(leapFunctionModel.SourceLeapFunction, false, false, LeapValueOps.IsNotEmpty);
        }

        /// <summary>
        /// Each selected item is matched by Id against a fresh read from the service, so the stored
        /// function is copied rather than the list's wrapper.
        /// </summary>
        private void ExecuteCopyCommand()
        {
            var functions = _leapFunctionService.getFunctions();
            var copyFunctions = new List<LeapFunction>();
            foreach (var function in SelectedFunctions)
            {
                copyFunctions.Add(functions.Where(a => a.Id == function.SourceLeapFunction.Id).FirstOrDefault());
            }

            if (copyFunctions != null)
            {
                // The function hierarchy with its dependencies is stored as a JSON string;
                // ExecutePasteCommand reads it back as DependenciesClipboardData with Asks and
                // Functions.
                var clipboardData = _dependenciesService.RetrieveLeapFunctionsHierarchy(copyFunctions);
                Clipboard.SetData(_clipboardDataFormat, JsonConvert.SerializeObject(clipboardData));
            }
        }

        private void ExecuteInsertAsRichTextCommand(LeapFunctionModel leapFunctionModel)
        {
            CreateAlbeRelFromFunction(leapFunctionModel.SourceLeapFunction, false, true, LeapValueOps.None);
        }

        private void ExecuteInsertAsCheckboxCommand(LeapFunctionModel leapFunctionModel)
        {
            CreateAlbeRelFromFunction(leapFunctionModel.SourceLeapFunction, true, false, LeapValueOps.None);
        }

        /// <summary>
        /// Questions are pasted first, then calculations, then any missing-dependency warning is
        /// shown, and the collected field keys are updated last.
        /// </summary>
        private void ExecutePasteCommand()
        {
            if (Clipboard.ContainsData(_clipboardDataFormat))
            {
                // GetData returns an object; ToString gives back the JSON string that
                // ExecuteCopyCommand stored.
                var clipboardData = JsonConvert.DeserializeObject<DependenciesClipboardData>(Clipboard.GetData(_clipboardDataFormat).ToString());
                List<string> fieldsToUpdate = new List<string>();
                string missingDependenciesMessage;

                // The null-conditional chain makes a null payload or a null Asks list compare as
                // false, so the block is skipped.
                if (clipboardData?.Asks?.Count() > 0)
                {
                    var asks = _leapAskService.GetAsks();

                    foreach (var leapAskToCopy in clipboardData.Asks)
                    {
                        // A question whose Id already exists is handed to the
                        // overwrite-or-duplicate dialog and is not added to fieldsToUpdate. A new
                        // one is appended at the end (index -1) and its key "LEAPAsk/<Id>" is
                        // queued.
                        var ask = asks.Where(a => a.Id == leapAskToCopy.Id).FirstOrDefault();

                        if (ask != null)
                        {
                            var input = new OverwriteOrDuplicateInput
                            {
                                CurrentDocument = _context.CurrentDocument,
                                Type = "Question",
                                Name = ask.Name,
                                Id = ask.Id,
                                AskToCopy = leapAskToCopy
                            };

                            _uiApplicationFacadeService.ShowOverwriteOrDuplicateDialog(input);
                        }
                        else
                        {
                            _leapAskService.AddOrUpdate(leapAskToCopy, -1);
                            fieldsToUpdate.Add("LEAPAsk/" + leapAskToCopy.Id);
                        }
                    }

                    // The question refresh and the document update are published once after the
                    // loop, and only when the payload had questions.
                    _context.EventAggregator.GetEvent<RefreshQuestionsEvent>().Publish();
                    _context.LeapEventsService.SendUpdateDocumentEvent(_context.CurrentDocument.WordDocument);
                }

                if (clipboardData?.Functions?.Count() > 0)
                {
                    foreach (var functionToCopy in clipboardData.Functions)
                    {
                        // Passing true routes existing Ids through the dialog; that path returns
                        // an empty key, which is not queued.
                        var fieldToUpdate = DuplicateOrPasteFunction(functionToCopy, true);

                        if (!String.IsNullOrEmpty(fieldToUpdate))
                        {
                            fieldsToUpdate.Add(fieldToUpdate);
                        }
                    }
                }

                // Called with the whole payload, after both pastes have been done.
                missingDependenciesMessage = _dependenciesService.GetMissingDependenciesMessage(clipboardData);

                if (!String.IsNullOrEmpty(missingDependenciesMessage))
                {
                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                    {
                        WindowTitle = LocalisationUtils.GetResource("customMessageBox_MissingDependencies_Title"),
                        Message = missingDependenciesMessage + Environment.NewLine,
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Warning
                    });
                }

                // A failed field update is logged at debug level and swallowed, so the questions
                // and calculations already pasted stay in place.
                try
                {
                    _customXmlService.UpdateFields(_context.CurrentDocument, fieldsToUpdate, false);
                }
                catch (Exception e)
                {
                    _logger.Debug(e);
                }
            }
        }

        /// <summary>
        /// Passing false skips the dialog, so an item already in the list is copied at once. The
        /// returned field key is ignored and no fields are updated here.
        /// </summary>
        private void ExecuteDuplicateCommand(LeapFunctionModel leapFunctionModel)
        {
            DuplicateOrPasteFunction(leapFunctionModel.SourceLeapFunction, false);
            var missingDependenciesMessage = _dependenciesService.GetMissingDependenciesMessage(leapFunctionModel.SourceLeapFunction);

            if (!String.IsNullOrEmpty(missingDependenciesMessage))
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_MissingDependencies_Title"),
                    Message = missingDependenciesMessage + Environment.NewLine,
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Warning
                });
            }
        }

        /// <summary>
        /// Asks for confirmation; any answer other than Yes leaves everything unchanged.
        /// </summary>
        private void ExecuteDeleteCommand(LeapFunctionModel leapFunctionModel)
        {
            CustomMessageBoxInput customMessageBoxInput = new CustomMessageBoxInput
            {
                WindowTitle = LocalisationUtils.GetResource("customMessageBox_DeleteCalc_Title"),
                Message = LocalisationUtils.GetResource("customMessageBox_DeleteCalculationConfirmation_Message"),
                Button = CustomMessageBoxButton.YesNo,
                Icon = MessageBoxImage.Warning
            };

            if (CustomMessageBoxWindow.ShowCustomMessageBox(customMessageBoxInput).Result ==
                CustomMessageBoxResult.Yes)
            {
                // The function is removed from the store by Id and from the calculation session by
                // Name. It is then removed from the shown list and the selection, and listeners
                // are notified last.
                _leapFunctionService.Remove(leapFunctionModel.SourceLeapFunction.Id);
                _documentCalculationSessionService.RemoveCalculation(leapFunctionModel.SourceLeapFunction.Name);
                Calculations.Remove(leapFunctionModel);
                SelectedFunctions.Remove(leapFunctionModel);
                RaiseCalculationCollectionChangedEvent();
            }
        }

        private void ExecuteEditCommand(LeapFunctionModel leapFunctionModel)
        {
            SelectedFunction = leapFunctionModel;
            EditCalculationEvent(leapFunctionModel, null);
        }

        private void ExecuteFindInDocumentCommand(LeapFunctionModel leapFunctionModel)
        {
            // Raised with the model as sender and null args; locating the field is left to
            // subscribers.
            FindInDocumentEvent(leapFunctionModel, null);
        }

        /// <summary>
        /// The content-control type is chosen in this order: checkbox, then rich text, then
        /// Dropdown for a Boolean return type, otherwise PlainText. For example, isCheckbox false,
        /// isRichText false and a Boolean function give Dropdown. Any exception is logged and shown
        /// as an unexpected error.
        /// </summary>
        private void CreateAlbeRelFromFunction(LeapFunction func, bool isCheckbox, bool isRichText, LeapValueOps op)
        {
            try
            {
                // If the compatibility check fails, the method returns without inserting anything
                // or showing a message from here.
                if (!ContentControlUtility.CheckContentControlsCompatibility(_context.CurrentDocument))
                {
                    return;
                }

                var albeRelContentControlService = ServiceLocator.Resolve<IAlbeRelContentControlService>();
                var type = isCheckbox ? ContentControlType.CheckBox :
                    isRichText ? ContentControlType.RichText :
                    func.ReturnDataType == Content.Contracts.Models.DataType.Boolean ? ContentControlType.Dropdown : ContentControlType.PlainText;
                var contentControl = albeRelContentControlService.InsertField(_context.CurrentDocument, func, op, type);
                // Ensures the document data exists before the new field is registered and updated.
                _customXmlService.EnsureDocumentHasTalveRexumentData(_context.CurrentDocument);
                UpdateIfFieldUpdateList(contentControl);
                // Uses the same "LEAPFunction/<Id>" key form that DuplicateOrPasteFunction returns
                // for paste.
                List<string> fieldsToUpdate = new List<string> { "LEAPFunction/" + func.Id };
                _customXmlService.UpdateFields(_context.CurrentDocument, fieldsToUpdate, false);
            }
            catch (Exception e)
            {
                _logger.Error(e);
                ErrorHandlerUtils.ShowUnexpectedError(e, "LEAP", "");
            }
        }

        /// <summary>
        /// Saves the visible calculations in their current list order; hidden functions are not
        /// part of Calculations.
        /// </summary>
        public void UpdateOrders()
        {
            var leapFunctionsList = Calculations.Select(a => a.SourceLeapFunction).ToList();
            _leapFunctionService.Save(leapFunctionsList);
        }
        /// <summary>
        /// Passes the new content control and the current document to the resolved service.
        /// </summary>
        public void UpdateIfFieldUpdateList(Microsoft.Office.Interop.Word.ContentControl cc)
        {
            var ifFieldUpdateService = ServiceLocator.Resolve<IIfFieldUpdateService>();
            ifFieldUpdateService.UpdateList(_context.CurrentDocument, cc);
        }

        /// <summary>
        /// Returns the field key to update, or an empty string when the overwrite-or-duplicate
        /// dialog handled an existing Id. The id flag is true when a calculation with the same Id
        /// is already listed.
        /// </summary>
        private string DuplicateOrPasteFunction(LeapFunction functionToCopy, bool promptConfirmation)
        {
            var existingFunction = Calculations.FirstOrDefault(a => a.SourceLeapFunction.Id == functionToCopy.Id);
            bool id = existingFunction != null;

            if (id && promptConfirmation)
            {
                var input = new OverwriteOrDuplicateInput
                {
                    CurrentDocument = _context.CurrentDocument,
                    Type = "Calculation",
                    Name = existingFunction.SourceLeapFunction.Name,
                    Id = existingFunction.SourceLeapFunction.Id,
                    FunctionToCopy = functionToCopy
                };

                var dialogOutput = _uiApplicationFacadeService.ShowOverwriteOrDuplicateDialog(input);

                // Unless the dialog was cancelled, the list is reloaded, and the item with the Id
                // reported by the dialog is selected.
                if (dialogOutput.Action != OverwriteOrDuplicateAction.Cancel)
                {
                    RefreshCalculationsList();
                    SelectedFunction = Calculations.Where(c => c.SourceLeapFunction.Id == dialogOutput.Id).FirstOrDefault();
                }

                return String.Empty;
            }

            // Copy receives whether the Id already exists. The name is then made unique against
            // all current calculation names.
            var copy = functionToCopy.Copy(id);
            List<string> allCalcsNames = Calculations.Select(a => a.SourceLeapFunction.Name).ToList();
            copy.Name = ParameterNaming.MakeNameUnique(copy.Name, allCalcsNames);
            var newCalc = new LeapFunctionModel(copy);
            // IndexOf works on the unfiltered collection. With the selection at index 2, the copy
            // is stored and inserted at 3; with no selection, or a selection not in the list, it
            // goes at the end (index -1).
            int selectedIndex = SelectedFunction != null ? Calculations.IndexOf(SelectedFunction) : -1;

            if (selectedIndex != -1)
            {
                _leapFunctionService.AddOrUpdate(copy, selectedIndex + 1);
                Calculations.Insert(selectedIndex + 1, newCalc);
            }
            else
            {
                _leapFunctionService.AddOrUpdate(copy, -1);
                Calculations.Add(newCalc);
            }

            // The copy becomes the selection and is registered in the session under its unique
            // name.
            SelectedFunction = newCalc;
            _documentCalculationSessionService.UpdateCalculation(copy, copy.Name);
            RaiseCalculationCollectionChangedEvent();
            // The key is built from the source function's Id, not from the copy's.
            return "LEAPFunction/" + functionToCopy.Id;
        }

        private void RaiseCalculationCollectionChangedEvent()
        {
            CalculationsCollectionChanged(this, null);
        }
    }
}
