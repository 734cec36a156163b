/*
 * Backs the dialog for adding or editing a conditional field, which holds a condition mapping and
 * a list of test/value entries. DialogInit works on a copy of the given field. It splits that
 * copy's values into a list the user can reorder and a sorted, fixed-order list of special test
 * strings, then loads the localised labels and the instructions-pane setting. The commands change
 * only the copy, and after each change both display lists are rebuilt from
 * Field.ConditionalValueModels. Save validates the copy, merges the two lists back into it, writes
 * it to the Word document and stores the pane setting. A confirmed cancel removes the new content
 * control or resets its name. DialogInit must run before any command, because _context and Field
 * are only set there.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Linq;
using System.Windows;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Mapping;
using ElriZa.Robin.Utility;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Mvvm;
using ElriZa.Services.DI;

namespace ElriZa.Robin.ConditionalFields
{
    public partial class AddEditConditionalFieldWindowViewModel : BindableBase
    {
        private readonly ILogger _logger;
        /// <summary>
        /// Document context set in DialogInit. Opening the mapping dialog, saving and cancelling
        /// all read CurrentDocument from it, so none of them can run before DialogInit.
        /// </summary>
        private IContext _context;
        private readonly IUIApplicationFacadeService _uiApplicationFacadeService;
        /// <summary>
        /// Resolved through the service locator in the constructor rather than injected. It
        /// supplies the instructions-pane flag at DialogInit and receives it back on save.
        /// </summary>
        private readonly IAutomationSettingsService _automationSettingsService;
        /// <summary>
        /// Names of the other conditional fields, matched exactly against Field.Name in Validate to
        /// reject duplicates. If the caller left this field's own name in the list, every save
        /// would fail with the duplicate error.
        /// </summary>
        List<string> _otherConditionalFieldsNames { get; set; }

        public DelegateCommand OpenConditionMappingCommand { get; protected set; }

        public DelegateCommand<Window> SaveCommand { get; protected set; }

        public DelegateCommand<Window> CancelCommand { get; protected set; }

        public DelegateCommand AddTestValueCommand { get; protected set; }

        public DelegateCommand DeleteTestValueCommand { get; private set; }

        public DelegateCommand<object> SelectedItemChangedCommand { get; private set; }

        public DelegateCommand ShowInstructionsPaneCommand { get; protected set; }

        /// <summary>
        /// The edited copy of the caller's field, not the caller's instance, so unsaved edits do
        /// not reach the original model until ExecuteSaveCommand runs.
        /// </summary>
        private ConditionalFieldModel _field;
        public ConditionalFieldModel Field
        {
            get
            {
                return _field;
            }
            set
            {
                SetProperty(ref _field, value);
            }
        }

        /// <summary>
        /// Values without a special test string, in the order they have in
        /// Field.ConditionalValueModels. These are the entries the user can drag, and ReorderItems
        /// indexes into this collection.
        /// </summary>
        private ObservableCollection<ConditionalValueModel> _reorderableValues;
        public ObservableCollection<ConditionalValueModel> ReorderableValues
        {
            get
            {
                return _reorderableValues;
            }
            set
            {
                SetProperty(ref _reorderableValues, value);
            }
        }

        /// <summary>
        /// Values with a special test string, sorted by the model's own default comparison. They
        /// are always placed after the reorderable values when the lists are merged back into
        /// Field.
        /// </summary>
        private ObservableCollection<ConditionalValueModel> _fixedOrderValues;
        public ObservableCollection<ConditionalValueModel> FixedOrderValues
        {
            get
            {
                return _fixedOrderValues;
            }
            set
            {
                SetProperty(ref _fixedOrderValues, value);
            }
        }

        private Icon _windowIcon;
        public Icon WindowIcon
        {
            get
            {
                return _windowIcon;
            }
            set
            {
                SetProperty(ref _windowIcon, value);
            }
        }

        /// <summary>
        /// Compares Action with the literal "add" using ordinary string equality, so any other
        /// value, including null or a different casing, yields the edit title.
        /// </summary>
        public string WindowTitleResource
        {
            get
            {
                return (Action == "add") ? LocalisationUtils.GetResource("addEditConditionalFieldWindow_Title") : LocalisationUtils.GetResource("addEditConditionalFieldWindow_Edit_Title");
            }
        }

        /// <summary>
        /// Copied from the dialog input in DialogInit. The value "add" makes a confirmed cancel
        /// remove the content control from the document, and anything else only resets its name.
        /// </summary>
        public string Action { get; set; }

        /// <summary>
        /// Starts at -1, meaning no selection. DeleteConditionalValue reads the backing field
        /// directly and applies it as a position in Field.ConditionalValueModels to choose the next
        /// selection.
        /// </summary>
        private int _selectedConditionalValueIndex = -1;
        public int SelectedConditionalValueIndex
        {
            get { return _selectedConditionalValueIndex; }
            set
            {

                SetProperty(ref _selectedConditionalValueIndex, value);
            }
        }

        public ConditionalValueModel SelectedConditionalValueModel
        {
            get { return Field?.SelectedConditionalValueModel; }
            // Whenever a non-null value differs from the current fixed-order selection, that
            // selection is cleared and announced. This means only one of the two lists shows a
            // highlighted row at a time.
            set
            {
                // Setting property through Field so that ConditionalValues
                // on setter trigger, since it is set on the Setter of property
                Field.SelectedConditionalValueModel = value;
                RaisePropertyChanged(nameof(SelectedConditionalValueModel));

                if (value != null && _selectedFixedOrderValueModel != value)
                {
                    _selectedFixedOrderValueModel = null;
                    RaisePropertyChanged(nameof(SelectedFixedOrderValueModel));
                }
            }
        }

        private int _selectedFixedOrderValueIndex = -1;
        public int SelectedFixedOrderValueIndex
        {
            get { return _selectedFixedOrderValueIndex; }
            set
            {
                SetProperty(ref _selectedFixedOrderValueIndex, value);
            }
        }

        private ConditionalValueModel _selectedFixedOrderValueModel;
        public ConditionalValueModel SelectedFixedOrderValueModel
        {
            get { return _selectedFixedOrderValueModel; }
            // SetProperty returns false when the same model is assigned again, so a repeated
            // assignment does not push anything into Field. A null assignment also leaves Field's
            // selection as it was.
            set
            {
                if (SetProperty(ref _selectedFixedOrderValueModel, value))
                {
                    // The value now equals _selectedFixedOrderValueModel, so the shared selection
                    // follows the fixed list and the clearing step in
                    // SelectedConditionalValueModel does not fire.
                    if (value != null)
                    {
                        // Setting property through Field so that ConditionalValues
                        // on setter trigger, since it is set on the Setter of property
                        Field.SelectedConditionalValueModel = value;
                        RaisePropertyChanged(nameof(SelectedConditionalValueModel));
                    }
                }
            }
        }

        /// <summary>
        /// Set on both the save path and the confirmed-cancel path just before the window closes,
        /// so it is true whenever either command has finished its work.
        /// </summary>
        private bool _hasExecutedCancel;
        public bool HasExecutedCancel
        {
            get { return _hasExecutedCancel; }
            set
            {
                SetProperty(ref _hasExecutedCancel, value);
            }
        }

        /// <summary>
        /// Defaults to true but is overwritten in DialogInit from the stored settings.
        /// ExecuteShowInstructionsPaneCommand toggles it, and the new value is only persisted when
        /// the user saves.
        /// </summary>
        private bool _showInstructionsPane = true;
        public bool ShowInstructionsPane
        {
            get { return _showInstructionsPane; }
            set
            {
                SetProperty(ref _showInstructionsPane, value);
            }
        }

        /// <summary>
        /// This and each following Resource property hold a localised label that
        /// SetLocalisationResources fills once, at the end of DialogInit. Until then they are null,
        /// and nothing in this class sets them again.
        /// </summary>
        private string _headerResource;
        public string HeaderResource
        {
            get { return _headerResource; }
            set
            {
                SetProperty(ref _headerResource, value);
            }
        }

        private string _nameResource;
        public string NameResource
        {
            get { return _nameResource; }
            set
            {
                SetProperty(ref _nameResource, value);
            }
        }

        private string _descriptionResource;
        public string DescriptionResource
        {
            get { return _descriptionResource; }
            set
            {
                SetProperty(ref _descriptionResource, value);
            }
        }

        private string _ifResource;
        public string IfResource
        {
            get { return _ifResource; }
            set
            {
                SetProperty(ref _ifResource, value);
            }
        }

        private string _selectButtonResource;
        public string SelectButtonResource
        {
            get { return _selectButtonResource; }
            set
            {
                SetProperty(ref _selectButtonResource, value);
            }
        }

        private string _addTestValueTooltipResource;
        public string AddTestValueTooltipResource
        {
            get { return _addTestValueTooltipResource; }
            set
            {
                SetProperty(ref _addTestValueTooltipResource, value);
            }
        }

        private string _saveButtonResource;
        public string SaveButtonResource
        {
            get { return _saveButtonResource; }
            set
            {
                SetProperty(ref _saveButtonResource, value);
            }
        }

        private string _cancelButtonResource;
        public string CancelButtonResource
        {
            get { return _cancelButtonResource; }
            set
            {
                SetProperty(ref _cancelButtonResource, value);
            }
        }

        private string _instructionsHeaderResource;
        public string InstructionsHeaderResource
        {
            get { return _instructionsHeaderResource; }
            set
            {
                SetProperty(ref _instructionsHeaderResource, value);
            }
        }

        private string _instructionsSubHeaderResource;
        public string InstructionsSubHeaderResource
        {
            get { return _instructionsSubHeaderResource; }
            set
            {
                SetProperty(ref _instructionsSubHeaderResource, value);
            }
        }

        private string _instructionsOneResource;
        public string InstructionsOneResource
        {
            get { return _instructionsOneResource; }
            set
            {
                SetProperty(ref _instructionsOneResource, value);
            }
        }

        private string _instructionsOnePartOneResource;
        public string InstructionsOnePartOneResource
        {
            get { return _instructionsOnePartOneResource; }
            set
            {
                SetProperty(ref _instructionsOnePartOneResource, value);
            }
        }

        private string _instructionsOnePartTwoResource;
        public string InstructionsOnePartTwoResource
        {
            get { return _instructionsOnePartTwoResource; }
            set
            {
                SetProperty(ref _instructionsOnePartTwoResource, value);
            }
        }

        private string _instructionsOnePartThreeResource;
        public string InstructionsOnePartThreeResource
        {
            get { return _instructionsOnePartThreeResource; }
            set
            {
                SetProperty(ref _instructionsOnePartThreeResource, value);
            }
        }

        private string _instructionsOnePartFourResource;
        public string InstructionsOnePartFourResource
        {
            get { return _instructionsOnePartFourResource; }
            set
            {
                SetProperty(ref _instructionsOnePartFourResource, value);
            }
        }

        private string _instructionsTwoResource;
        public string InstructionsTwoResource
        {
            get { return _instructionsTwoResource; }
            set
            {
                SetProperty(ref _instructionsTwoResource, value);
            }
        }

        private string _instructionsTwoPartOneResource;
        public string InstructionsTwoPartOneResource
        {
            get { return _instructionsTwoPartOneResource; }
            set
            {
                SetProperty(ref _instructionsTwoPartOneResource, value);
            }
        }

        private string _instructionsTwoPartTwoResource;
        public string InstructionsTwoPartTwoResource
        {
            get { return _instructionsTwoPartTwoResource; }
            set
            {
                SetProperty(ref _instructionsTwoPartTwoResource, value);
            }
        }

        private string _instructionsTwoPartThreeResource;
        public string InstructionsTwoPartThreeResource
        {
            get { return _instructionsTwoPartThreeResource; }
            set
            {
                SetProperty(ref _instructionsTwoPartThreeResource, value);
            }
        }

        private string _instructionsThreeResource;
        public string InstructionsThreeResource
        {
            get { return _instructionsThreeResource; }
            set
            {
                SetProperty(ref _instructionsThreeResource, value);
            }
        }

        private string _instructionsThreePartOneResource;
        public string InstructionsThreePartOneResource
        {
            get { return _instructionsThreePartOneResource; }
            set
            {
                SetProperty(ref _instructionsThreePartOneResource, value);
            }
        }

        private string _instructionsThreePartTwoResource;
        public string InstructionsThreePartTwoResource
        {
            get { return _instructionsThreePartTwoResource; }
            set
            {
                SetProperty(ref _instructionsThreePartTwoResource, value);
            }
        }

        private string _instructionsFourResource;
        public string InstructionsFourResource
        {
            get { return _instructionsFourResource; }
            set
            {
                SetProperty(ref _instructionsFourResource, value);
            }
        }

        private string _instructionsFourPartOneResource;
        public string InstructionsFourPartOneResource
        {
            get { return _instructionsFourPartOneResource; }
            set
            {
                SetProperty(ref _instructionsFourPartOneResource, value);
            }
        }

        private string _instructionsFourPartTwoResource;
        public string InstructionsFourPartTwoResource
        {
            get { return _instructionsFourPartTwoResource; }
            set
            {
                SetProperty(ref _instructionsFourPartTwoResource, value);
            }
        }

        private string _instructionsFourPartThreeResource;
        public string InstructionsFourPartThreeResource
        {
            get { return _instructionsFourPartThreeResource; }
            set
            {
                SetProperty(ref _instructionsFourPartThreeResource, value);
            }
        }

        private string _conditionValuePlaceholderResource;
        public string ConditionValuePlaceholderResource
        {
            get { return _conditionValuePlaceholderResource; }
            set
            {
                SetProperty(ref _conditionValuePlaceholderResource, value);
            }
        }

        private string _conditionValueInstructionsPartOneResource;
        public string ConditionValueInstructionsPartOneResource
        {
            get { return _conditionValueInstructionsPartOneResource; }
            set
            {
                SetProperty(ref _conditionValueInstructionsPartOneResource, value);
            }
        }

        private string _conditionValueInstructionsPartTwoResource;
        public string ConditionValueInstructionsPartTwoResource
        {
            get { return _conditionValueInstructionsPartTwoResource; }
            set
            {
                SetProperty(ref _conditionValueInstructionsPartTwoResource, value);
            }
        }

        private string _hideInstructionsPaneResource;
        public string HideInstructionsPaneResource
        {
            get { return _hideInstructionsPaneResource; }
            set
            {
                SetProperty(ref _hideInstructionsPaneResource, value);
            }
        }

        private string _showInstructionsPaneResource;
        public string ShowInstructionsPaneResource
        {
            get { return _showInstructionsPaneResource; }
            set
            {
                SetProperty(ref _showInstructionsPaneResource, value);
            }
        }

        /// <summary>
        /// Only creates services and commands. The object cannot be used until DialogInit supplies
        /// the context, the field and the action.
        /// </summary>
        public AddEditConditionalFieldWindowViewModel(IUIApplicationFacadeService iuiApplicationFacadeService,
                                                     IConditionalFieldContentControlService conditionalFieldContentControlService)
        {
            // The content-control service stored here writes the field into the Word document on
            // save and removes or renames the control on cancel.
            _logger = LoggerFactory.Create<AddEditConditionalFieldWindowViewModel>();
            _contentControlService = conditionalFieldContentControlService;
            _uiApplicationFacadeService = iuiApplicationFacadeService;
            _automationSettingsService = ServiceLocator.Resolve<IAutomationSettingsService>();
            InitCommands();
        }

        /// <summary>
        /// Every command is created without a can-execute predicate, so all of them stay enabled
        /// and each handler guards its own preconditions.
        /// </summary>
        private void InitCommands()
        {
            OpenConditionMappingCommand = new DelegateCommand(ExecuteOpenConditionMappingCommand);
            SaveCommand = new DelegateCommand<Window>(ExecuteSaveCommand);
            CancelCommand = new DelegateCommand<Window>(ExecuteCancelCommand);
            AddTestValueCommand = new DelegateCommand(ExecuteAddTestValueCommand);
            DeleteTestValueCommand = new DelegateCommand(ExecuteDeleteTestValueCommand);
            SelectedItemChangedCommand = new DelegateCommand<object>(ExecuteSelectedItemChangedCommand);
            ShowInstructionsPaneCommand = new DelegateCommand(ExecuteShowInstructionsPaneCommand);
        }

        /// <summary>
        /// The order matters. Field must be a copy before the CollectionChanged handler is
        /// attached, and the display lists must be built before the selection and its index are
        /// restored. The selected index comes from Field.ConditionalValueModels, so if no value is
        /// selected IndexOf returns -1, which matches the "no selection" default.
        /// </summary>
        public void DialogInit(AddEditConditionalFieldInput dialogParams)
        {
            _context = dialogParams.CurrentDocumentContext;
            _otherConditionalFieldsNames = dialogParams.OtherConditionalFieldsNames;
            Action = dialogParams.Action;
            Field = dialogParams.CurrentItem.Copy();
            // The handler is attached to the collection instance present at this moment. Later
            // code that assigns a new collection to Field therefore calls
            // ConditionalValueModels_CollectionChanged itself after the change.
            Field.ConditionalValueModels.CollectionChanged += ConditionalValueModels_CollectionChanged;
            ConditionalValueModels_CollectionChanged();

            // Routing the model's own selection back through the property raises change
            // notification and clears any stale fixed-order selection.
            SelectedConditionalValueModel = Field.SelectedConditionalValueModel;
            int selectedIndex = Field.ConditionalValueModels.IndexOf(SelectedConditionalValueModel);
            SelectedConditionalValueIndex = selectedIndex;

            AutomationConditionalFieldsSettings automationConditionalFieldsSettings = _automationSettingsService.GetConditionalFieldsSettings();
            ShowInstructionsPane = automationConditionalFieldsSettings.ShowInstructionsPane;
            SetLocalisationResources();
        }

        /// <summary>
        /// Reads every label from the localisation resources in one pass. Adding a new label means
        /// adding both a property above and a line here.
        /// </summary>
        private void SetLocalisationResources()
        {
            HeaderResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Header_Label");
            NameResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Name_Label");
            DescriptionResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Description_Label");
            IfResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_If_Label");
            SelectButtonResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_SelectButton_Label");
            AddTestValueTooltipResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_AddTestValue_Tooltip");
            SaveButtonResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_SaveButton_Label");
            CancelButtonResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_CancelButton_Label");
            InstructionsHeaderResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_InstructionsHeader_Label");
            InstructionsSubHeaderResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_InstructionsSubHeader_Label");
            InstructionsOneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_One_Label");
            InstructionsOnePartOneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_One_PartOne_Label");
            InstructionsOnePartTwoResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_One_PartTwo_Label");
            InstructionsOnePartThreeResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_One_PartThree_Label");
            InstructionsOnePartFourResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_One_PartFour_Label");
            InstructionsTwoResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Two_Label");
            InstructionsTwoPartOneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Two_PartOne_Label");
            InstructionsTwoPartTwoResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Two_PartTwo_Label");
            InstructionsTwoPartThreeResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Two_PartThree_Label");
            InstructionsThreeResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Three_Label");
            InstructionsThreePartOneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Three_PartOne_Label");
            InstructionsThreePartTwoResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Three_PartTwo_Label");
            InstructionsFourResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Four_Label");
            InstructionsFourPartOneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Four_PartOne_Label");
            InstructionsFourPartTwoResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Four_PartTwo_Label");
            InstructionsFourPartThreeResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_Instructions_Four_PartThree_Label");
            ConditionValuePlaceholderResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_ConditionValuePlaceholder_Label");
            ConditionValueInstructionsPartOneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_ConditionValueInstructions_PartOne_Label");
            ConditionValueInstructionsPartTwoResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_ConditionValueInstructions_PartTwo_Label");
            HideInstructionsPaneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_HideInstructionsPane_Label");
            ShowInstructionsPaneResource = LocalisationUtils.GetResource("addEditConditionalFieldWindow_ShowInstructionsPane_Label");
        }

        /// <summary>
        /// Event overload that drops the arguments. Any add, remove, move or reset on the
        /// subscribed collection rebuilds both lists in full.
        /// </summary>
        private void ConditionalValueModels_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            ConditionalValueModels_CollectionChanged();
        }

        /// <summary>
        /// Both collections are replaced with new instances rather than edited in place, so bound
        /// views always receive a fresh source. For example, values [A, S2, B, S1], where S marks a
        /// special test string, give ReorderableValues [A, B] and FixedOrderValues [S1, S2] if S1
        /// sorts before S2.
        /// </summary>
        private void ConditionalValueModels_CollectionChanged()
        {
            ReorderableValues = new ObservableCollection<ConditionalValueModel>(Field.ConditionalValueModels.Where(cfm => !cfm.IsSpecialTestString));
            List<ConditionalValueModel> fixedOrderValuesList = Field.ConditionalValueModels.Where(cfm => cfm.IsSpecialTestString).ToList();
            fixedOrderValuesList.Sort();
            FixedOrderValues = new ObservableCollection<ConditionalValueModel>(fixedOrderValuesList);
        }

        /// <summary>
        /// Assigning an empty collection and then the original one makes Field's
        /// ConditionalValueModels setter run twice. Passing null skips the removal and only forces
        /// the refresh.
        /// </summary>
        public void RefreshDataGrid(ConditionalValueModel tobeRemoved)
        {
            if (tobeRemoved != null)
            {
                Field.ConditionalValueModels.Remove(tobeRemoved);
            }

            //force update the ConditionalValueModels so the datagrid will update itself.
            var tempDataSource = Field.ConditionalValueModels;
            Field.ConditionalValueModels = new ObservableCollection<ConditionalValueModel>();
            Field.ConditionalValueModels = tempDataSource;
            ConditionalValueModels_CollectionChanged();
        }

        /// <summary>
        /// The current condition is passed as the preselected value, and every binding source is
        /// allowed with no data type restriction.
        /// </summary>
        private void ExecuteOpenConditionMappingCommand()
        {
            MappingInput mappingInput = new MappingInput()
            {
                CurrentDocument = _context.CurrentDocument,
                RestrictDataType = false,
                AllowedDataType = null,
                SelectedLeapValue = Field.Condition,
                WindowTitle = LocalisationUtils.GetResource("addEditConditionalFieldWindow_OpenMappingWindow_Title"),
                AllowedBindingSources = BindingSourceUtil.GetAllBindingSources()
            };
            MappingOutput mappingOutput = _uiApplicationFacadeService.ShowMappingDialog(mappingInput);
            // Using "== false" on the nullable result means a null output and a cancelled output
            // both leave Field.Condition unchanged.
            if (mappingOutput?.IsCancelled == false)
            {
                Field.Condition = mappingOutput.SelectedMapping;
            }
        }

        private void ExecuteCancelCommand(Window window)
        {
            IsCancelling(window, true);
        }

        /// <summary>
        /// Validate runs first, so a ValidationException stops the method before anything is
        /// written to the document or settings. RefreshConditionalValueModels then rebuilds Field's
        /// values as the reorderable entries followed by the fixed ones, so the stored order
        /// matches what the user sees. Field.UpdateSourceConditionalField runs before Field.Source
        /// is handed to the custom XML write and the rename.
        /// </summary>
        private void ExecuteSaveCommand(Window window)
        {
            try
            {
                Validate();
                RefreshConditionalValueModels();

                Field.UpdateSourceConditionalField();

                _contentControlService.AddOrUpdateConditionalFieldCustomXml(_context.CurrentDocument.WordDocument,
                                                                                     Field.Source);
                _contentControlService.UpdateContentControlName(_context.CurrentDocument.WordDocument, Field.Source.Id, Field.Source.Name);

                // Only the instructions-pane flag is saved, and only when the save succeeds.
                // Toggling the pane and then cancelling does not persist the change.
                _automationSettingsService.UpdateConditionalFieldsSettings(new AutomationConditionalFieldsSettings()
                {
                    ShowInstructionsPane = ShowInstructionsPane
                });
                _automationSettingsService.SaveAutomationSettings();

                HasExecutedCancel = true;
                // Passing true sets DialogResult, so the code that opened the dialog modally can
                // tell a save from a cancel.
                CloseWindow(window, true);
            }
            catch (ValidationException ex)
            {
                // A validation failure is shown as an expected error and the window stays open, so
                // the user can fix the input and save again.
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex);
            }
            catch (Exception ex)
            {
                // Any other failure also keeps the window open. If it happens after the custom XML
                // write, that write has already been made.
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// The new entry gets an empty test and the default value text. Because Validate rejects
        /// any entry with an empty Test, the user must fill in the test before the dialog can save.
        /// The entry is appended to Field's collection, the lists are rebuilt, and tag colours are
        /// recalculated to include it.
        /// </summary>
        private void ExecuteAddTestValueCommand()
        {
            var newValue = new ConditionalValueModel(new ConditionalValue()
            {
                Test = string.Empty,
                Value = RobinResources.RobinResourcesData.Files.Words_DEFAULT_LEAP_CONDITIONAL_FIELD_CONDITIONAL_VALUE
            }, Field);
            Field.ConditionalValueModels.Add(newValue);
            ConditionalValueModels_CollectionChanged();
            Field.UpdateTagColors();
        }

        /// <summary>
        /// Does nothing when no value is selected. The count covers special entries too: with one
        /// regular and one special value the count is 2, so deleting is allowed, while a single
        /// remaining value triggers the information box instead.
        /// </summary>
        private void ExecuteDeleteTestValueCommand()
        {
            if (Field.SelectedConditionalValueModel != null)
            {
                if (Field.ConditionalValueModels.Count > 1)
                {
                    DeleteConditionalValue(Field.SelectedConditionalValueModel);
                }
                else
                {
                    CustomMessageBoxInput input = new CustomMessageBoxInput()
                    {
                        WindowTitle = LocalisationUtils.GetResource("customMessageBox_CannotDeleteCondition_Title"),
                        Message = LocalisationUtils.GetResource("customMessageBox_ConditionalFieldRequired_Message"),
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Information
                    };
                    CustomMessageBoxWindow.ShowCustomMessageBox(input);
                }
            }
        }

        /// <summary>
        /// The selectedItem argument is not used. The method reorders Field's values so regular
        /// entries keep their relative order and come first, followed by the special entries in
        /// sorted order, then rebuilds the lists. Except works as a set operation, so repeated
        /// references among the special entries appear once in the result.
        /// </summary>
        private void ExecuteSelectedItemChangedCommand(object selectedItem)
        {
            List<ConditionalValueModel> regularOrderValuesList = Field.ConditionalValueModels.Where(c => !c.IsSpecialTestString).ToList();
            List<ConditionalValueModel> fixedOrderValuesList = Field.ConditionalValueModels.Except(regularOrderValuesList).ToList();
            fixedOrderValuesList.Sort();
            regularOrderValuesList.AddRange(fixedOrderValuesList);
            Field.ConditionalValueModels = new ObservableCollection<ConditionalValueModel>(regularOrderValuesList);
            ConditionalValueModels_CollectionChanged();
        }

        /// <summary>
        /// Asks for confirmation, showing the entry's source test in the message. A No answer
        /// leaves everything unchanged.
        /// </summary>
        private void DeleteConditionalValue(ConditionalValueModel model)
        {
            CustomMessageBoxInput input = new CustomMessageBoxInput()
            {
                WindowTitle = LocalisationUtils.GetResource("customMessageBox_Confirm_Title"),
                Message = string.Format(LocalisationUtils.GetResource("customMessageBox_ConfirmDelCondition_Message"), model.Source.Test),
                Button = CustomMessageBoxButton.YesNo,
                Icon = MessageBoxImage.Question
            };
            CustomMessageBoxResult confirmDialogResult = CustomMessageBoxWindow.ShowCustomMessageBox(input).Result;

            if (confirmDialogResult == CustomMessageBoxResult.Yes)
            {
                // The index is captured before the removal so the selection can move to whichever
                // entry slides into that position.
                int selectedConditionValueIndex = _selectedConditionalValueIndex;

                Field.ConditionalValueModels.Remove(model);

                // The selection is left alone when the list is now empty or nothing was selected.
                // For example, with 3 entries and index 1 deleted, the entry that was at 2 is now
                // at 1 and becomes selected. With index 2 deleted, 2 is not below the new count of
                // 2, so entry 0 is selected.
                if (Field.ConditionalValueModels.Count > 0 && selectedConditionValueIndex != -1)
                {
                    SelectedConditionalValueModel = selectedConditionValueIndex < Field.ConditionalValueModels.Count ? Field.ConditionalValueModels[selectedConditionValueIndex] : Field.ConditionalValueModels[0];
                }

                ConditionalValueModels_CollectionChanged();
                Field.UpdateTagColors();
            }
        }

        /// <summary>
        /// The checks run in a fixed order and the first failure throws, so the user sees one
        /// message at a time. Name, format, duplicate name, condition and values are checked in
        /// that sequence.
        /// </summary>
        private void Validate()
        {
            if (string.IsNullOrEmpty(Field.Name))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_NameRequired_Error"));
            }
            if (!FieldNameValidationUtil.IsValidLanguageIndependentIdentifier(Field.Name))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_ConditionalFieldFormat_Error"));
            }
            // Uses ordinary string equality, so names that differ only in case are not treated as
            // duplicates.
            if (_otherConditionalFieldsNames.Any(n => n == Field.Name))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_DuplicatedConditionalField_Error"));
            }
            // A condition that exists but has MappingType.Unknown counts as missing, the same as
            // null.
            if (Field.Condition == null || Field.Condition.MappingType == MappingType.Unknown)
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_ConditionMissing_Error"));
            }
            // An empty Test on any entry, special ones included, fails the whole save.
            if (Field.ConditionalValueModels == null ||
                Field.ConditionalValueModels.Count == 0 ||
                Field.ConditionalValueModels.Any(a => String.IsNullOrEmpty(a.Test)))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_ConditionValuesRequired_Error"));
            }
        }

        /// <summary>
        /// Sets DialogResult before closing, so the value reaches the caller of ShowDialog: true
        /// after a save, false after a confirmed cancel.
        /// </summary>
        private void CloseWindow(Window window, bool result)
        {
            window.DialogResult = result;
            window.Close();
        }


        /// <summary>
        /// Both indexes are positions within ReorderableValues only, so fixed-order entries cannot
        /// be moved in among them. For example, [A, B, C] with Move(0, 2) becomes [B, C, A], and
        /// Field then holds B, C, A followed by the fixed entries.
        /// </summary>
        public void ReorderItems(int oldIndex, int newIndex)
        {
            ReorderableValues.Move(oldIndex, newIndex);
            RefreshConditionalValueModels();
        }

        /// <summary>
        /// Replaces Field's collection with a new one. The CollectionChanged handler attached in
        /// DialogInit is not on this new instance.
        /// </summary>
        private void RefreshConditionalValueModels()
        {
            Field.ConditionalValueModels = new ObservableCollection<ConditionalValueModel>(ReorderableValues);
            Field.ConditionalValueModels.AddRange(FixedOrderValues);
        }

        /// <summary>
        /// Returns whether the user confirmed. When shouldCloseWindow is false, the document is
        /// still cleaned up but the window is left for the caller to close, so a caller already
        /// inside a closing path can use the answer without closing again.
        /// </summary>
        public bool IsCancelling(Window window, bool shouldCloseWindow)
        {
            CustomMessageBoxInput input = new CustomMessageBoxInput()
            {
                WindowTitle = LocalisationUtils.GetResource("customMessageBox_CancelCommand_Label"),
                Message = LocalisationUtils.GetResource("customMessageBox_UnsavedChanges_Message"),
                Button = CustomMessageBoxButton.YesNo,
                Icon = MessageBoxImage.Question
            };
            CustomMessageBoxResult confirmDialogResult = CustomMessageBoxWindow.ShowCustomMessageBox(input).Result;
            var shouldCancel = confirmDialogResult == CustomMessageBoxResult.Yes;

            if (shouldCancel)
            {
                // A field still being added has no saved state to keep, so its content control is
                // removed from the document. An edited field keeps its control and only has the
                // control's name reset to Field.Source.Name.
                if (Action == "add")
                {
                    _contentControlService.RemoveConditionalFieldControl(_context.CurrentDocument.WordDocument, Field.Source.Id);
                }
                else
                {
                    _contentControlService.UpdateContentControlName(_context.CurrentDocument.WordDocument, Field.Source.Id, Field.Source.Name);
                }
                HasExecutedCancel = true;

                if (shouldCloseWindow)
                {
                    CloseWindow(window, false);
                }
            }
            return shouldCancel;

        }

        /// <summary>
        /// Only flips the visible state of the pane. The change is written to settings when
        /// ExecuteSaveCommand succeeds.
        /// </summary>
        private void ExecuteShowInstructionsPaneCommand()
        {
            ShowInstructionsPane = !ShowInstructionsPane;
        }
    }
}
