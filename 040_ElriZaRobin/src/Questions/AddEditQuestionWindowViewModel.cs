/*
 * Backs the dialog that adds or edits a single question (a LeapAsk) stored in a Word document and
 * shows it as a node in a question tree. DialogInit takes the document context, resolves the ask
 * and function services for that document, copies either the existing ask or a fresh one into
 * bindable properties through LoadLeapAsk, and subscribes to the prompt-parameter events. While
 * the user edits, property setters keep the default-answer state consistent with the chosen UI
 * control type. SaveCommand runs CreateAsk, which validates and writes the properties back into
 * the same _leapAsk object, then persists it, updates the tree, merges custom XML fields, retitles
 * content controls and renames references when the name changed. Any exception during save reverts
 * the ask and tree. The two MappingInput fields hold the one constructor argument, so settings
 * left by one mapping dialog remain visible to the other unless overwritten.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ElriZa.Content;
using ElriZa.Content.Contracts;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.Common.QuestionsList;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Facade;
using ElriZa.Robin.InputParameter;
using ElriZa.Robin.Mapping;
using ElriZa.Robin.Questions.AddEdit;
using ElriZa.Robin.Utility;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Microsoft.Office.Interop.Word;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using DataType = ElriZa.Content.Contracts.Models.DataType;
using Window = System.Windows.Window;

namespace ElriZa.Robin.Questions
{
    public partial class AddEditQuestionWindowViewModel : BindableBase
    {
        /// <summary>
        /// TypeName value given to tree nodes that represent questions; UpdateTree stamps it on
        /// each node it creates.
        /// </summary>
        private const string ASK_TYPE = "ask";
        /// <summary>
        /// TypeName value that marks group nodes in Tree; IsGroupAlreadyExists compares against it.
        /// </summary>
        private const string GROUP_TYPE = "group";

        #region Private Members

        private readonly ILogger _logger;
        /// <summary>
        /// Resolved in DialogInit for the current Word document; all reads and writes of asks in
        /// this class go through it.
        /// </summary>
        private ILeapAskService _leapAskService;
        /// <summary>
        /// Filled in DialogInit and reloaded by FillPromptValue after a save, so it reflects what
        /// the service stored.
        /// </summary>
        private IList<LeapAsk> _leapAskList;
        /// <summary>
        /// Read from the ask service during DialogInit.
        /// </summary>
        private IList<LeapAskGroup> _leapAskGroupList;
        /// <summary>
        /// Document context passed in DialogInit; it supplies the Word document, window icon, event
        /// aggregator and the content-development flag.
        /// </summary>
        private IContext _context;
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private readonly string _applicationName;
        /// <summary>
        /// Holds the same instance as _conditionMappingInput; ExecuteOpenMappingCommand overwrites
        /// its restrictions each time before showing the mapping dialog.
        /// </summary>
        private readonly MappingInput _defaultAnswerMappingInput;
        /// <summary>
        /// Same object as _defaultAnswerMappingInput; ExecuteOpenConditionalMappingCommand resets
        /// data-type restrictions and binding sources before use.
        /// </summary>
        private readonly MappingInput _conditionMappingInput;
        private IEventAggregator _eventAggregator;
        /// <summary>
        /// Name as loaded; UpdateContentControlsTitle compares the saved name with it to decide
        /// whether content control titles must change.
        /// </summary>
        private string _originalName;
        /// <summary>
        /// Field ids returned by the renaming service, passed to MergeDocumentContentControls so
        /// only those fields are refreshed.
        /// </summary>
        private List<string> _changedFields = new List<string>();
        /// <summary>
        /// Built in DialogInit from the current document and the function service, then handed to
        /// the renaming service.
        /// </summary>
        private IDocumentCalculationSessionService _documentCalculationSessionService;
        /// <summary>
        /// Rewrites references to this question in other items when its name changes, and reports
        /// renamed prompt parameters.
        /// </summary>
        private IParameterRenamingService _parameterRenamingService;

        #endregion

        #region Public Properties

        private Icon _windowIcon;
        /// <summary>
        /// Taken from the document context in DialogInit so the dialog shows the host application's
        /// icon.
        /// </summary>
        public Icon WindowIcon
        {
            get => _windowIcon;
            set => SetProperty(ref _windowIcon, value);
        }

        private QuestionDialogMode _mode;
        /// <summary>
        /// Set to Question in DialogInit and changed through ChangeDialogMode.
        /// </summary>
        public QuestionDialogMode Mode
        {
            get => _mode;
            set => SetProperty(ref _mode, value);
        }

        //Localisation Resources
        private string _windowTitleResource;
        /// <summary>
        /// Starts as the Add title from SetLocalisationResources; DialogInit replaces it with the
        /// Edit title when Action is "edit", which only works because SetLocalisationResources runs
        /// first.
        /// </summary>
        public string WindowTitleResource
        {
            get => _windowTitleResource;
            set => SetProperty(ref _windowTitleResource, value);
        }

        private string _questionTabTitleResource;
        public string QuestionTabTitleResource
        {
            get => _questionTabTitleResource;
            set => SetProperty(ref _questionTabTitleResource, value);
        }

        private string _answerTabTitleResource;
        public string AnswerTabTitleResource
        {
            get => _answerTabTitleResource;
            set => SetProperty(ref _answerTabTitleResource, value);
        }

        private string _saveButtonResource;
        public string SaveButtonResource
        {
            get => _saveButtonResource;
            set => SetProperty(ref _saveButtonResource, value);
        }

        private string _cancelButtonResource;
        public string CancelButtonResource
        {
            get => _cancelButtonResource;
            set => SetProperty(ref _cancelButtonResource, value);
        }

        private string _questionHeaderResource;
        public string QuestionHeaderResource
        {
            get => _questionHeaderResource;
            set => SetProperty(ref _questionHeaderResource, value);
        }

        private string _answerHeaderResource;
        public string AnswerHeaderResource
        {
            get => _answerHeaderResource;
            set => SetProperty(ref _answerHeaderResource, value);
        }

        private string _conditionHeaderResource;
        public string ConditionHeaderResource
        {
            get => _conditionHeaderResource;
            set => SetProperty(ref _conditionHeaderResource, value);
        }

        private string _conditionInstructionsResource;
        public string ConditionInstructionsResource
        {
            get => _conditionInstructionsResource;
            set => SetProperty(ref _conditionInstructionsResource, value);
        }

        private string _questionNameResource;
        public string QuestionNameResource
        {
            get => _questionNameResource;
            set => SetProperty(ref _questionNameResource, value);
        }

        private string _questionTextResource;
        public string QuestionTextResource
        {
            get => _questionTextResource;
            set => SetProperty(ref _questionTextResource, value);
        }

        private string _questionFieldToTextResource;
        public string QuestionFieldToTextResource
        {
            get => _questionFieldToTextResource;
            set => SetProperty(ref _questionFieldToTextResource, value);
        }

        private string _ifConditionResource;
        public string IfConditionResource
        {
            get => _ifConditionResource;
            set => SetProperty(ref _ifConditionResource, value);
        }

        private string _thenConditionResource;
        public string ThenConditionResource
        {
            get => _thenConditionResource;
            set => SetProperty(ref _thenConditionResource, value);
        }

        private string _nameColumnResource;
        public string NameColumnResource
        {
            get => _nameColumnResource;
            set => SetProperty(ref _nameColumnResource, value);
        }

        private string _sourceColumnResource;
        public string SourceColumnResource
        {
            get => _sourceColumnResource;
            set => SetProperty(ref _sourceColumnResource, value);
        }

        private string _typeResource;
        public string TypeResource
        {
            get => _typeResource;
            set => SetProperty(ref _typeResource, value);
        }

        private string _defaultAnswerResource;
        public string DefaultAnswerResource
        {
            get => _defaultAnswerResource;
            set => SetProperty(ref _defaultAnswerResource, value);
        }

        private string _sourceResource;
        public string SourceResource
        {
            get => _sourceResource;
            set => SetProperty(ref _sourceResource, value);
        }

        private string _defaultAnswerTextResource;
        public string DefaultAnswerTextResource
        {
            get => _defaultAnswerTextResource;
            set => SetProperty(ref _defaultAnswerTextResource, value);
        }

        private string _dateDefaultAnswerResource;
        public string DateDefaultAnswerResource
        {
            get => _dateDefaultAnswerResource;
            set => SetProperty(ref _dateDefaultAnswerResource, value);
        }

        private string _booleanDefaultAnswerResource;
        public string BooleanDefaultAnswerResource
        {
            get => _booleanDefaultAnswerResource;
            set => SetProperty(ref _booleanDefaultAnswerResource, value);
        }

        private string _booleanUncheckedResource;
        public string BooleanUncheckedResource
        {
            get => _booleanUncheckedResource;
            set => SetProperty(ref _booleanUncheckedResource, value);
        }

        private string _booleanCheckedResource;
        public string BooleanCheckedResource
        {
            get => _booleanCheckedResource;
            set => SetProperty(ref _booleanCheckedResource, value);
        }

        private string _answerChoicesResource;
        public string AnswerChoicesResource
        {
            get => _answerChoicesResource;
            set => SetProperty(ref _answerChoicesResource, value);
        }

        private string _valueResource;
        public string ValueResource
        {
            get => _valueResource;
            set => SetProperty(ref _valueResource, value);
        }

        private string _defaultAnswerColumnResource;
        public string DefaultAnswerColumnResource
        {
            get => _defaultAnswerColumnResource;
            set => SetProperty(ref _defaultAnswerColumnResource, value);
        }

        private string _choiceTextResource;
        public string ChoiceTextResource
        {
            get => _choiceTextResource;
            set => SetProperty(ref _choiceTextResource, value);
        }

        private string _defaultAnswerSourceResource;
        public string DefaultAnswerSourceResource
        {
            get => _defaultAnswerSourceResource;
            set => SetProperty(ref _defaultAnswerSourceResource, value);
        }

        private string _textDefaultAnswerSourceResource;
        public string TextDefaultAnswerSourceResource
        {
            get => _textDefaultAnswerSourceResource;
            set => SetProperty(ref _textDefaultAnswerSourceResource, value);
        }

        private string _selectListSourceResource;
        public string SelectListSourceResource
        {
            get => _selectListSourceResource;
            set => SetProperty(ref _selectListSourceResource, value);
        }

        private string _radioListSourceResource;
        public string RadioListSourceResource
        {
            get => _radioListSourceResource;
            set => SetProperty(ref _radioListSourceResource, value);
        }

        private string _checkboxListSourceResource;
        public string CheckboxListSourceResource
        {
            get => _checkboxListSourceResource;
            set => SetProperty(ref _checkboxListSourceResource, value);
        }

        private string _multiSelectListSourceResource;
        public string MultiSelectListSourceResource
        {
            get => _multiSelectListSourceResource;
            set => SetProperty(ref _multiSelectListSourceResource, value);
        }

        private string _editPromptParameterResource;
        public string EditPromptParameterResource
        {
            get => _editPromptParameterResource;
            set => SetProperty(ref _editPromptParameterResource, value);
        }

        private string _deletePromptParameterResource;
        public string DeletePromptParameterResource
        {
            get => _deletePromptParameterResource;
            set => SetProperty(ref _deletePromptParameterResource, value);
        }

        private string _deleteOptionResource;
        public string DeleteOptionResource
        {
            get => _deleteOptionResource;
            set => SetProperty(ref _deleteOptionResource, value);
        }

        private string _optionsChoiceTextErrorResource;
        public string OptionsChoiceTextErrorResource
        {
            get => _optionsChoiceTextErrorResource;
            set => SetProperty(ref _optionsChoiceTextErrorResource, value);
        }

        /// <summary>
        /// Compared to the literals "add" and "edit"; DialogInit, SaveLeapAsk, UpdateTree,
        /// CreateAsk, ExecuteSaveCommand and RevertChanges each branch on it.
        /// </summary>
        public string Action { get; set; }

        /// <summary>
        /// Parent group node when the question lives inside a group, null for top level; its Id
        /// becomes the ask's GroupId and UpdateTree inserts into its GroupedAsks.
        /// </summary>
        public LeapAskModel Group { get; set; }

        /// <summary>
        /// Tree node for the question; in add mode UpdateTree replaces it with the newly created
        /// node, which SaveLeapAsk then uses to compute the storage index.
        /// </summary>
        public LeapAskModel CurrentItem { get; set; }

        /// <summary>
        /// Insertion position from the dialog input; -1 makes UpdateTree append instead of insert.
        /// </summary>
        public int Index { get; set; }

        /// <summary>
        /// Caller's tree collection; UpdateTree inserts the new node into it and RevertChanges
        /// removes it after a failed add.
        /// </summary>
        public ObservableCollection<LeapAskModel> Tree { get; set; }

        public int NextItemIndex { get; set; }

        private string _iD;
        /// <summary>
        /// Blank for a new ask; CreateAsk then assigns a fresh GUID, otherwise the loaded Id is
        /// kept.
        /// </summary>
        public string ID
        {
            get => _iD;
            set => SetProperty(ref _iD, value);
        }

        private string _text = "";
        public string Text
        {
            get => _text;
            // Null is turned into an empty string so Insert and Replace in the parameter handlers
            // always operate on a string.
            set => SetProperty(ref _text, value ?? string.Empty);
        }

        private int _textCaretIndex;
        /// <summary>
        /// Where ParameterAdded inserts the next parameter; LoadLeapAsk places it at the end of the
        /// loaded text.
        /// </summary>
        public int TextCaretIndex
        {
            get => _textCaretIndex;
            set => SetProperty(ref _textCaretIndex, value);
        }

        private string _name;
        public string Name
        {
            get => _name;
            set => SetProperty(ref _name, value);
        }

        private string _defaultAnswer;
        /// <summary>
        /// Static default for text-like answers; also rewritten when switching from Date to a text
        /// control.
        /// </summary>
        public string DefaultAnswer
        {
            get => _defaultAnswer;
            set => SetProperty(ref _defaultAnswer, value);
        }

        private List<DefaultAnswerType> _defaultAnswerTypes;
        /// <summary>
        /// Filled with every DefaultAnswerType value in DialogInit for the default-source selector.
        /// </summary>
        public List<DefaultAnswerType> DefaultAnswerTypes
        {
            get => _defaultAnswerTypes;
            set => SetProperty(ref _defaultAnswerTypes, value);
        }

        private string _conditionTestValue;
        /// <summary>
        /// Stored as the ask's ConditionTestValue only when the condition type is IsNotEqualTo; the
        /// other two types store fixed markers.
        /// </summary>
        public string ConditionTestValue
        {
            get => _conditionTestValue;
            set => SetProperty(ref _conditionTestValue, value);
        }

        private AnswerEditorType _selectedDefaultAnswerChoice;
        /// <summary>
        /// Derived from SelectedUIControlType in its setter; drives which editor is shown, the
        /// mapping dialog restrictions and the validation messages.
        /// </summary>
        public AnswerEditorType SelectedDefaultAnswerChoice
        {
            get => _selectedDefaultAnswerChoice;
            set => SetProperty(ref _selectedDefaultAnswerChoice, value);
        }

        /// <summary>
        /// Chosen display mode for the condition; LoadLeapAsk also falls back to Disabled when the
        /// ask has none.
        /// </summary>
        private AskDisplayMode _selectedDisplayModeIfConditionMet = AskDisplayMode.Disabled;
        public AskDisplayMode SelectedDisplayModeIfConditionMet
        {
            get => _selectedDisplayModeIfConditionMet;
            set => SetProperty(ref _selectedDisplayModeIfConditionMet, value);
        }

        private DefaultAnswerType _selectedDefaultAnswerType;
        public DefaultAnswerType SelectedDefaultAnswerType
        {
            get => _selectedDefaultAnswerType;
            set
            {
                // The flags below are set even when SetProperty reports no change, so assigning
                // the same value still re-syncs the two radio states.
                SetProperty(ref _selectedDefaultAnswerType, value);

                // Keeps IsStaticDefaultChecked and IsDefaultFromFieldChecked mutually exclusive:
                // Static selects the static section, any other value selects the field-source
                // section.
                switch (_selectedDefaultAnswerType)
                {
                    case DefaultAnswerType.Static:
                        IsStaticDefaultChecked = true;
                        IsDefaultFromFieldChecked = false;
                        break;
                    default:
                        IsStaticDefaultChecked = false;
                        IsDefaultFromFieldChecked = true;
                        break;
                }
            }
        }

        private ObservableCollection<OptionItemModel> _answerOptions = new ObservableCollection<OptionItemModel>();
        /// <summary>
        /// Static choices for list controls; CreateAsk converts each item to an OptionItem when the
        /// static default is selected.
        /// </summary>
        public ObservableCollection<OptionItemModel> AnswerOptions
        {
            get => _answerOptions;
            set => SetProperty(ref _answerOptions, value);
        }

        private OptionItemModel _selectedAnswerOption;
        /// <summary>
        /// Row targeted by the delete context menu; ExecuteDeleteOptionItemCommand resets it
        /// through the backing field.
        /// </summary>
        public OptionItemModel SelectedAnswerOption
        {
            get => _selectedAnswerOption;
            set => SetProperty(ref _selectedAnswerOption, value);
        }

        /// <summary>
        /// Placeholder mapping with MappingType Undefined; ValidateInput treats Undefined like null
        /// when the default must come from a source.
        /// </summary>
        private LeapValue _selectedDefaultAnswerMapping = new LeapValue() { DisplayName = LocalisationUtils.GetResource("addEditQuestionWindow_SelectedDefaultAnswerMapping_DisplayValue"), MappingType = MappingType.Undefined };
        public LeapValue SelectedDefaultAnswerMapping
        {
            get => _selectedDefaultAnswerMapping;
            set => SetProperty(ref _selectedDefaultAnswerMapping, value);
        }

        private LeapValue _selectedConditionMapping;
        /// <summary>
        /// Condition source chosen in the conditional mapping dialog; a mapping of type Undefined
        /// means the question has no condition.
        /// </summary>
        public LeapValue SelectedConditionMapping
        {
            get => _selectedConditionMapping;
            set => SetProperty(ref _selectedConditionMapping, value);
        }

        private ObservableCollection<PromptParameterFacade> _promptParameters = new ObservableCollection<PromptParameterFacade>();
        /// <summary>
        /// Parameters embedded in the question text; each is stored back on the ask by CreateAsk.
        /// </summary>
        public ObservableCollection<PromptParameterFacade> PromptParameters
        {
            get => _promptParameters;
            set => SetProperty(ref _promptParameters, value);
        }

        private PromptParameterFacade _selectedPromptParameter;
        /// <summary>
        /// Target of the edit and delete context menu commands and of ParameterUpdated.
        /// </summary>
        public PromptParameterFacade SelectedPromptParameter
        {
            get => _selectedPromptParameter;
            set => SetProperty(ref _selectedPromptParameter, value);
        }

        public DelegateCommand AddTextParameterCommand { get; private set; }
        public DelegateCommand AddConditionMappingCommand { get; private set; }

        private ConditionType _selectedConditionType;
        /// <summary>
        /// Encoded into the stored ConditionTestValue by CreateAsk and decoded again by
        /// LoadLeapAsk.
        /// </summary>
        public ConditionType SelectedConditionType
        {
            get => _selectedConditionType;
            set => SetProperty(ref _selectedConditionType, value);
        }

        /// <summary>
        /// Keys must match LeapAskUIType names: LoadLeapAsk finds the key from UIType.ToString()
        /// and CreateAsk parses it back with Enum.TryParse.
        /// </summary>
        public Dictionary<string, string> UIControlTypes { get; set; }

        /// <summary>
        /// Only these three condition types can be chosen; LoadLeapAsk and CreateAsk map each to a
        /// stored test value.
        /// </summary>
        public Dictionary<ConditionType, string> ConditionTypes { get; set; }

        /// <summary>
        /// Offers Hidden and Disabled only; the ask's own DisplayType is always set to Visible by
        /// CreateAsk.
        /// </summary>
        public Dictionary<AskDisplayMode, string> ConditionActionTypes { get; set; }

        private string _selectedUIControlType;
        public string SelectedUIControlType
        {
            get => _selectedUIControlType;
            set
            {
                // Captured before SetProperty so the old and new answer editor types can be
                // compared below.
                var oldUiControlType = _selectedUIControlType;

                SetProperty(ref _selectedUIControlType, value);

                // Re-derived on every assignment, including when the control type did not change.
                SelectedDefaultAnswerChoice = InferAnswerTypeByUIControlType(_selectedUIControlType);

                // Null only on the first assignment, so the cleanup and value conversion below are
                // skipped while the first ask is loading.
                if (oldUiControlType != null)
                {
                    var oldDefaultAnswerChoice = InferAnswerTypeByUIControlType(oldUiControlType);
                    // A source mapping chosen for one editor type may not fit another (Boolean and
                    // List restrict the data type), so the default falls back to static and the
                    // mapping is cleared. Example: SingleCheckbox to Date clears it; Text to
                    // TextArea keeps it because both are Text.
                    if (IsDefaultFromFieldChecked && oldDefaultAnswerChoice != SelectedDefaultAnswerChoice)
                    {
                        SelectedDefaultAnswerType = DefaultAnswerType.Static;
                        SelectedDefaultAnswerMapping = null;
                    }

                    //Clear default option if more than one is selected
                    if (GetAnswerType() == LeapAskAnswerType.OptionSingle)
                    {
                        // GetAnswerType counts every non-multi control as single, so moving from
                        // CheckboxList to Radio with two defaults clears all defaults, not only
                        // the extras.
                        if (AnswerOptions.Where(o => o.IsDefault).Count() > 1)
                        {
                            foreach (var answerOption in AnswerOptions)
                            {
                                answerOption.IsDefault = false;
                            }
                        }
                    }

                    // Carries a static default across the Text/Date boundary so the user's value
                    // is not lost when switching control types.
                    switch (SelectedDefaultAnswerChoice)
                    {
                        case AnswerEditorType.Text:
                            if (oldDefaultAnswerChoice == AnswerEditorType.Date)
                                DefaultAnswer = DetermineDefaultAnswer("Date");
                            break;
                        case AnswerEditorType.Date:
                            switch (oldDefaultAnswerChoice)
                            {
                                case AnswerEditorType.Text:
                                    // Parses the text with the current culture; on failure the
                                    // previous DefaultDate stays.
                                    DefaultDate = DateTime.TryParse(DefaultAnswer, out var defDate) ? defDate : DefaultDate;
                                    break;
                            }
                            break;
                    }
                }
            }
        }



        private bool _defaultCheckboxStateUnchecked = true;
        /// <summary>
        /// Only DefaultCheckboxStateChecked is read when saving or loaded from a stored value.
        /// </summary>
        public bool DefaultCheckboxStateUnchecked
        {
            get => _defaultCheckboxStateUnchecked;
            set => SetProperty(ref _defaultCheckboxStateUnchecked, value);
        }

        private bool _defaultCheckboxStateChecked;
        /// <summary>
        /// Stored as "true" or "false" by DetermineDefaultAnswer; LoadLeapAsk sets it only for the
        /// exact string "true".
        /// </summary>
        public bool DefaultCheckboxStateChecked
        {
            get => _defaultCheckboxStateChecked;
            set => SetProperty(ref _defaultCheckboxStateChecked, value);
        }

        private DateTime? _defaultDate;
        /// <summary>
        /// Null when no date default exists or the stored value did not parse; saved as an empty
        /// string in that case.
        /// </summary>
        public DateTime? DefaultDate
        {
            get => _defaultDate;
            set => SetProperty(ref _defaultDate, value);
        }

        private bool _isStaticDefaultChecked = true;
        /// <summary>
        /// Starts true so a new question begins with a static default.
        /// </summary>
        public bool IsStaticDefaultChecked
        {
            get => _isStaticDefaultChecked;
            set => SetProperty(ref _isStaticDefaultChecked, value);
        }

        private bool _isDefaultFromFieldChecked;
        /// <summary>
        /// When true, ValidateInput requires a defined source mapping and CreateAsk stores the
        /// mapping instead of a static value.
        /// </summary>
        public bool IsDefaultFromFieldChecked
        {
            get => _isDefaultFromFieldChecked;
            set => SetProperty(ref _isDefaultFromFieldChecked, value);
        }

        /// <summary>
        /// The ask being edited; in edit mode it is the same object as CurrentItem.SourceLeapAsk,
        /// so CreateAsk mutates the tree item's ask directly, which is why ExecuteSaveCommand takes
        /// a copy first.
        /// </summary>
        private LeapAsk _leapAsk;

        private bool _showDeleteContextMenu = true;
        public bool ShowDeleteContextMenu
        {
            get => _showDeleteContextMenu;
            set => SetProperty(ref _showDeleteContextMenu, value);
        }

        public DelegateCommand OpenPromptParameterCommand { get; protected set; }

        public DelegateCommand<Window> CancelCommand { get; protected set; }

        public DelegateCommand<Window> SaveCommand { get; protected set; }

        public DelegateCommand OpenMappingCommand { get; protected set; }

        public DelegateCommand SelectMappingCommand { get; protected set; }

        public DelegateCommand OpenConditionalMappingCommand { get; protected set; }

        public DelegateCommand EditPromptParameterCommand { get; protected set; }

        public DelegateCommand DeletePromptParameterCommand { get; protected set; }

        public DelegateCommand DeleteOptionItemCommand { get; protected set; }

        /// <summary>
        /// Receives the option item whose default checkbox was clicked.
        /// </summary>
        public DelegateCommand<object> UncheckOtherDefaultAnswersCommand { get; protected set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Only document-independent setup happens here; services tied to the Word document are
        /// resolved later in DialogInit. Both mapping fields receive the same mappingInput, and the
        /// application name is kept for error dialog captions.
        /// </summary>
        public AddEditQuestionWindowViewModel(IUIApplicationFacadeService iuiApplicationFacadeService, MappingInput mappingInput)
        {
            _logger = LoggerFactory.Create<AddEditQuestionWindowViewModel>();
            _iuiApplicationFacadeService = iuiApplicationFacadeService;
            _defaultAnswerMappingInput = mappingInput;
            _conditionMappingInput = mappingInput;
            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;
            InitCommands();
            InitUIControlTypes();
            InitConditionTypes();
            InitConditionActionTypes();
        }

        /// <summary>
        /// Wires each bound command to its Execute method; the commands have no CanExecute
        /// predicates.
        /// </summary>
        private void InitCommands()
        {
            SaveCommand = new DelegateCommand<Window>(ExecuteSaveCommand);
            CancelCommand = new DelegateCommand<Window>(ExecuteCancelCommand);
            AddTextParameterCommand = new DelegateCommand(ExecuteAddTextParameterCommand);
            OpenMappingCommand = new DelegateCommand(ExecuteOpenMappingCommand);
            OpenConditionalMappingCommand = new DelegateCommand(ExecuteOpenConditionalMappingCommand);
            DeletePromptParameterCommand = new DelegateCommand(ExecuteDeletePromptParameterCommand);
            EditPromptParameterCommand = new DelegateCommand(ExecuteEditPromptParameterCommand);
            UncheckOtherDefaultAnswersCommand = new DelegateCommand<object>(ExecuteUncheckOtherCheckbox);
            DeleteOptionItemCommand = new DelegateCommand(ExecuteDeleteOptionItemCommand);
        }

        /// <summary>
        /// Lookup of control-type keys to localised display names; a key not in
        /// InferAnswerTypeByUIControlType or DetermineDefaultAnswer falls through to the Text
        /// behaviour there.
        /// </summary>
        private void InitUIControlTypes()
        {
            UIControlTypes = new Dictionary<string, string>
            {
                { "Text", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_TextBox_DisplayValue") },
                { "TextArea", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_TextArea_DisplayValue") },
                { "Date", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_Date_DisplayValue") },
                { "SingleCheckbox", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_SingleCheckbox_DisplayValue") },
                { "Radio", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_Radio_DisplayValue") },
                { "Select", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_Select_DisplayValue") },
                { "CheckboxList", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_CheckboxList_DisplayValue") },
                { "MultiSelect", LocalisationUtils.GetResource("addEditQuestionWindow_UIControlType_MultiSelect_DisplayValue") }
            };
        }

        /// <summary>
        /// Builds the condition-type choices shown in the condition section.
        /// </summary>
        private void InitConditionTypes()
        {
            ConditionTypes = new Dictionary<ConditionType, string>
            {
                { ConditionType.IsNotEqualTo, LocalisationUtils.GetResource("addEditQuestionWindow_ConditionType_IsNotEqualTo_DisplayValue") },
                { ConditionType.IsEmpty, LocalisationUtils.GetResource("addEditQuestionWindow_ConditionType_IsEmpty_DisplayValue") },
                { ConditionType.IsNotEmpty, LocalisationUtils.GetResource("addEditQuestionWindow_ConditionType_IsNotEmpty_DisplayValue") },
            };
        }

        /// <summary>
        /// Builds the two choices for how a question behaves when its condition is not met.
        /// </summary>
        private void InitConditionActionTypes()
        {
            ConditionActionTypes = new Dictionary<AskDisplayMode, string>
            {
                { AskDisplayMode.Hidden, LocalisationUtils.GetResource("addEditQuestionWindow_ConditionActionType_Hidden_DisplayValue") },
                { AskDisplayMode.Disabled, LocalisationUtils.GetResource("addEditQuestionWindow_ConditionActionType_Disabled_DisplayValue") }
            };
        }

        /// <summary>
        /// Handler for QuestionPromptParameterAddedEvent, subscribed in InitEvents. The caret is
        /// computed before Text changes; e.g. Text "Hello ", caret 6 and display "[Client]" give
        /// "Hello [Client]" with caret 14. TextCaretIndex must lie within 0..Text.Length or Insert
        /// throws.
        /// </summary>
        private void ParameterAdded(LeapAskPromptParameter param)
        {
            if (param == null) return;
            PromptParameters.Add(new PromptParameterFacade(param));
            var newCaretIndex = TextCaretIndex + param.ParameterNameDisplay.Length;
            Text = Text.Insert(TextCaretIndex, param.ParameterNameDisplay);
            TextCaretIndex = newCaretIndex;
        }

        /// <summary>
        /// Handler for QuestionPromptParameterUpdatedEvent; it always edits
        /// SelectedPromptParameter, whichever parameter the event carries. RenameQuestionReferences
        /// also publishes this event, and this subscription receives it.
        /// </summary>
        private void ParameterUpdated(LeapAskPromptParameter param)
        {
            if (param == null) return;

            var existingParameter = PromptParameters.Where(n => n == SelectedPromptParameter).FirstOrDefault();
            if (existingParameter != null)
            {
                var oldName = existingParameter.ParameterName;
                existingParameter.ParameterName = param.ParameterName;
                existingParameter.MappingValue = param.MappingValue;

                // Editing an item's properties raises no collection change, so the collection
                // property is re-announced to refresh the bound list.
                RaisePropertyChanged(nameof(PromptParameters));

                SelectedPromptParameter = existingParameter; 

                // String.Replace swaps every occurrence of the old parameter name in Text for the
                // new one.
                Text = Text.Replace(oldName, SelectedPromptParameter.ParameterName);
            }
        }

        #endregion


        /// <summary>
        /// Must run before the dialog is used: it sets _context first because every service below
        /// is created for _context.CurrentDocument.WordDocument, and localisation runs before the
        /// edit title override.
        /// </summary>
        public void DialogInit(AddEditQuestionWindowInput dialogParams)
        {
            _context = dialogParams.CurrentDocumentContext;
            _documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();
            _leapAskService = _documentDataServicesFactory.GetILeapAskServiceInstance(_context.CurrentDocument.WordDocument);
            _leapAskList = _leapAskService.GetAsks();
            _leapAskGroupList = _leapAskService.GetLeapAskGroups();
            var _leapFunctionService =  _documentDataServicesFactory.GetILeapFunctionServiceInstance(_context.CurrentDocument.WordDocument);
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();

            // Lists every DefaultAnswerType value for the UI.
            DefaultAnswerTypes = Enum.GetValues(typeof(DefaultAnswerType)).Cast<DefaultAnswerType>().ToList();

            _documentCalculationSessionService = new DocumentCalculationSessionService(_context.CurrentDocument, _leapFunctionService);
            // The renaming service shares the function service and calculation session created
            // just above.
            _parameterRenamingService = new ParameterRenamingService(_leapFunctionService, _documentCalculationSessionService, _leapAskService);

            WindowIcon = _context.WindowIcon;

            SetLocalisationResources();

            if (dialogParams != null)
            {
                Action = dialogParams.Action;
                Mode = QuestionDialogMode.Question;
                CurrentItem = dialogParams.CurrentItem;
                Tree = dialogParams.Tree;
                Group = dialogParams.Group;
                Index = dialogParams.NextIndex;

                // Edit loads the tree item's existing ask by reference; add builds a new ask whose
                // GroupId is the group's Id or empty for top level.
                if (Action == "edit")
                {
                    WindowTitleResource = LocalisationUtils.GetResource("addEditQuestionWindow_Edit_Title");
                    LoadLeapAsk(CurrentItem.SourceLeapAsk);
                }
                else
                {
                    LeapAsk newAsk = new LeapAsk()
                    {
                        GroupId = Group != null ? Group.Id : string.Empty,
                    };

                    LoadLeapAsk(newAsk);
                }

                // Subscribed last; _eventAggregator is only set here, and the add/edit parameter
                // dialogs are handed that aggregator.
                InitEvents();
            }
        }

        #region Localisation

        /// <summary>
        /// Fills every display string from the localisation resources; the window title is set to
        /// the Add variant and may be replaced afterwards.
        /// </summary>
        private void SetLocalisationResources()
        {
            WindowTitleResource = LocalisationUtils.GetResource("addEditQuestionWindow_Add_Title");
            QuestionTabTitleResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_Title");
            AnswerTabTitleResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_Title");
            SaveButtonResource = LocalisationUtils.GetResource("addEditQuestionWindow_SaveButton_Label");
            CancelButtonResource = LocalisationUtils.GetResource("addEditQuestionWindow_CancelButton_Label");
            QuestionHeaderResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTabHeader_Label");
            AnswerHeaderResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTabHeader_Label");
            ConditionHeaderResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_ConditionHeader_Label");
            ConditionInstructionsResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_ConditionInstructions_Label");
            QuestionNameResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_QuestionName_Label");
            QuestionTextResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_QuestionText_Label");
            QuestionFieldToTextResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_QuestionAddFieldToText_Label");
            IfConditionResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_IfCondition_Label");
            ThenConditionResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_ThenCondition_Label");
            NameColumnResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_NameColumn_Label");
            SourceColumnResource = LocalisationUtils.GetResource("addEditQuestionWindow_QuestionTab_SourceColumn_Label");

            TypeResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_Type_Label");
            DefaultAnswerResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_DefaultAnswer_Label");
            SourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_Source_Label");
            DefaultAnswerTextResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_DefaultAnswerText_Label");
            DateDefaultAnswerResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_DateDefaultAnswer_Label");
            BooleanDefaultAnswerResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_BooleanDefaultAnswer_Label");
            BooleanUncheckedResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_BooleanUnchecked_Label");
            BooleanCheckedResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_BooleanChecked_Label");
            AnswerChoicesResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_AnswerChoices_Label");
            ChoiceTextResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_ChoiceTextColumn_Label");
            ValueResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_ValueColumn_Label");
            DefaultAnswerColumnResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_DefaultAnswerColumn_Label");
            DefaultAnswerSourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_DefaultAnswerSource_Label");
            TextDefaultAnswerSourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_TextDefaultAnswerSource_Label");
            SelectListSourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_SelectListSource_Label");
            RadioListSourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_RadioListSource_Label");
            CheckboxListSourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_CheckboxListSource_Label");
            MultiSelectListSourceResource = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_MultiSelectListSource_Label");

            EditPromptParameterResource = LocalisationUtils.GetResource("addEditQuestionWindow_PromptParameterContextMenuEdit_Label");
            DeletePromptParameterResource = LocalisationUtils.GetResource("addEditQuestionWindow_PromptParameterContextMenuDelete_Label");
            DeleteOptionResource = LocalisationUtils.GetResource("addEditQuestionWindow_OptionsContextMenuDelete_Label");
            OptionsChoiceTextErrorResource = LocalisationUtils.GetResource("addEditQuestionWindow_OptionsChoiceTextError_Tooltip");
        }

        #endregion

        #region Events Handling

        /// <summary>
        /// Subscribes the two prompt-parameter handlers on the document context's aggregator, which
        /// is also the aggregator passed to the parameter dialogs.
        /// </summary>
        private void InitEvents()
        {
            _eventAggregator = _context.EventAggregator;
            _eventAggregator.GetEvent<QuestionPromptParameterAddedEvent>().Subscribe(ParameterAdded);
            _eventAggregator.GetEvent<QuestionPromptParameterUpdatedEvent>().Subscribe(ParameterUpdated);
        }

        #endregion

        #region Load LeapAsk

        /// <summary>
        /// Copies an ask into the bindable state. Both collections are cleared first so a second
        /// load does not duplicate rows, and control type and prompt parameters are set last.
        /// </summary>
        public void LoadLeapAsk(LeapAsk leapAsk)
        {
            _leapAsk = leapAsk;

            PromptParameters.Clear();
            AnswerOptions.Clear();

            ID = leapAsk.Id;
            // A null prompt becomes empty, and the caret is placed after the last character.
            Text = leapAsk.PromptWithParameters ?? string.Empty;
            TextCaretIndex = !string.IsNullOrWhiteSpace(Text) ? Text.Length : 0;
            Name = leapAsk.Name;
            _originalName = _leapAsk.Name;
            _leapAsk = leapAsk;

            // Fresh placeholder used when the ask has no condition or no default source.
            var defaultMapping = new LeapValue() { DisplayName = LocalisationUtils.GetResource("addEditQuestionWindow_SelectedDefaultAnswerMapping_DisplayValue"), MappingType = MappingType.Undefined };
            if (_leapAsk.Condition != null && _leapAsk.Condition.MappingType != MappingType.Undefined)
            {
                SelectedConditionMapping = _leapAsk.Condition;
                // Stored "[NOTEMPTY]" shows IsEmpty with an empty test value, an empty stored
                // value shows IsNotEmpty, anything else shows IsNotEqualTo. A null stored value is
                // not "" and so shows IsNotEqualTo with a null test value.
                ConditionTestValue = _leapAsk.ConditionTestValue == "[NOTEMPTY]" ? string.Empty : _leapAsk.ConditionTestValue;
                SelectedConditionType = _leapAsk.ConditionTestValue == "[NOTEMPTY]" ? ConditionType.IsEmpty : ConditionTestValue == "" ? ConditionType.IsNotEmpty : ConditionType.IsNotEqualTo;
                SelectedDisplayModeIfConditionMet = _leapAsk.ConditionUnmetDisplay ?? AskDisplayMode.Disabled;
            }
            else
            {
                SelectedConditionMapping = defaultMapping;
                ConditionTestValue = string.Empty;
                SelectedDisplayModeIfConditionMet = AskDisplayMode.Disabled;
            }

            // List questions take their default either from an options mapping (FromSource) or
            // from the stored option list.
            if (_leapAsk.IsMultipleChoices)
            {
                if (_leapAsk.OptionsMapping != null)
                {
                    SelectedDefaultAnswerType = DefaultAnswerType.FromSource;
                    SelectedDefaultAnswerMapping = _leapAsk.OptionsMapping;
                }
                else
                {
                    AnswerOptions.AddRange(_leapAsk.Options.Select(item => new OptionItemModel(item)));
                }
            }
            else
            {
                //If default value is undefined or static, we need to direct the user to static section
                if (_leapAsk.DefaultTextAnswer == null || _leapAsk.DefaultTextAnswer.MappingType == MappingType.Undefined)
                {
                    SelectedDefaultAnswerType = DefaultAnswerType.Static;
                    SelectedDefaultAnswerMapping = defaultMapping;
                    DefaultAnswer = _leapAsk.DefaultValue;
                    // Matches only the exact lowercase "true" written by DetermineDefaultAnswer.
                    DefaultCheckboxStateChecked = _leapAsk.DefaultValue == "true";

                    if (!string.IsNullOrWhiteSpace(_leapAsk.DefaultValue))
                        DefaultDate = DateTime.TryParse(_leapAsk.DefaultValue, out var defDate) ? (DateTime?)defDate : null;
                }
                else
                {
                    SelectedDefaultAnswerType = DefaultAnswerType.FromSource;
                    SelectedDefaultAnswerMapping = _leapAsk.DefaultTextAnswer;
                }
            }

            // Assigning here runs the setter's side effects; if UIType has no matching key the
            // result is null and the next line assigns "Text", running the setter again.
            SelectedUIControlType = UIControlTypes
                                    .Where(c => c.Key == _leapAsk.UIType.ToString())
                                    .Select(c => c.Key)
                                    .FirstOrDefault();
            SelectedUIControlType = SelectedUIControlType ?? "Text";

            // Added after the text so each facade corresponds to a placeholder already present in
            // Text.
            if (_leapAsk.PromptParameters != null)
            {
                PromptParameters.AddRange(_leapAsk.PromptParameters.Select(p => new PromptParameterFacade(p)));
            }
        }

        #endregion

        #region Helper

        /// <summary>
        /// Only CheckboxList and MultiSelect allow several selections; every other key, including
        /// Text and Date, counts as OptionSingle.
        /// </summary>
        private LeapAskAnswerType GetAnswerType()
        {
            return SelectedUIControlType == "CheckboxList" || SelectedUIControlType == "MultiSelect" ? LeapAskAnswerType.OptionMultiple : LeapAskAnswerType.OptionSingle;
        }

        #endregion

        #region Save

        /// <summary>
        /// For single-answer lists, keeps at most one default by clearing every other option.
        /// Example: A default, user ticks C at index 2, so A and B are cleared. An item not in the
        /// list, or not an OptionItemModel, gives -1 and nothing changes.
        /// </summary>
        private void ExecuteUncheckOtherCheckbox(object currentItem)
        {
            if (GetAnswerType() != LeapAskAnswerType.OptionMultiple)
            {
                var itemIndex = AnswerOptions.IndexOf(currentItem as OptionItemModel);

                if (itemIndex != -1)
                {
                    for (int i = 0; i < AnswerOptions.Count; i++)
                    {
                        if (i != itemIndex)
                        {
                            AnswerOptions[i].IsDefault = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The copy is taken before CreateAsk mutates _leapAsk, and only for edit. Steps run in
        /// order: build, persist, merge the ask's own field, refresh the prompt, retitle controls,
        /// rename references, close. Any exception is logged, shown as expected or unexpected, the
        /// changes are reverted and the window stays open.
        /// </summary>
        private void ExecuteSaveCommand(Window window)
        {
            var original = Action == "edit" ? CopyOriginal() : null;
            try
            {
                CreateAsk();
                SaveLeapAsk(_leapAsk, Action);

                MergeDocumentContentControls(_context.CurrentDocument, new List<string> { $"LEAPAsk/{_leapAsk.Id}" });

                FillPromptValue(_leapAsk);

                UpdateContentControlsTitle(_leapAsk);

                // Renames references only when editing, the old name was not blank, and the saved
                // name differs from it.
                if (!string.IsNullOrWhiteSpace((original as LeapAsk)?.Name) && (_leapAsk.Name != (original as LeapAsk)?.Name))
                {
                    RenameQuestionReferences();
                }

                CloseWindow(window, true);
            }
            catch (AggregateException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName, "");
                RevertChanges(original);
            }
            catch (ValidationException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName, "");
                RevertChanges(original);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, _applicationName, "");
                RevertChanges(original);
            }
        }

        /// <summary>
        /// Add rejects a case-insensitive duplicate name, inserts the node into the tree, then
        /// stores the ask at the index the new node occupies; edit renames the node and updates the
        /// ask in place.
        /// </summary>
        private void SaveLeapAsk(LeapAsk leapAsk, string action)
        {
            if (action == "add")
            {
                if (IsQuestionAlreadyExists(_leapAsk))
                    throw new ValidationException(LocalisationUtils.GetResource("messageBox_DuplicatedQuestion_Error"));

                UpdateTree(_leapAsk);
                var index = CurrentItem.GetQuestionIndex(Tree);

                _leapAskService.AddOrUpdate(_leapAsk, index);
            }
            else
            {
                UpdateTree(_leapAsk);

                _leapAskService.AddOrUpdate(_leapAsk);
            }
        }

        /// <summary>
        /// The renaming service returns the ids of fields that now reference the new name. Each
        /// renamed prompt parameter is republished, the affected fields are merged into the
        /// document, and the questions list is told to refresh.
        /// </summary>
        private void RenameQuestionReferences()
        {
            _changedFields.Clear();
            _changedFields = _parameterRenamingService.RenameReferences(_leapAsk);

            foreach (var renamedPromptParameter in _parameterRenamingService.RenamedPromptParameters(_leapAsk))
            {
                _eventAggregator.GetEvent<QuestionPromptParameterUpdatedEvent>().Publish(renamedPromptParameter);
            }

            MergeDocumentContentControls(_context.CurrentDocument, _changedFields);
            _eventAggregator.GetEvent<RefreshQuestionsEvent>().Publish();
        }

        /// <summary>
        /// Snapshot from LeapAsk.Copy(false), returned as object and cast back in RevertChanges.
        /// </summary>
        private object CopyOriginal()
        {
            return _leapAsk.Copy(false);
        }

        /// <summary>
        /// After a failed add, the tree node and the stored ask are removed by Id. After a failed
        /// edit, the snapshot becomes the working ask and the tree item's source, the node name is
        /// restored and the snapshot is written back to the service.
        /// </summary>
        private void RevertChanges(object original)
        {
            if (Action == "add")
            {
                Tree.Remove(CurrentItem);
                _leapAskService.Remove(_leapAsk.Id);
            }
            else
            {
                _leapAsk = (LeapAsk)original;
                CurrentItem.SourceLeapAsk = _leapAsk;
                CurrentItem.Name = _leapAsk.Name;
                _leapAskService.AddOrUpdate(_leapAsk);
            }
        }

        /// <summary>
        /// Compares lowercased names against a fresh GetAsks result and ignores the ask with the
        /// same Id, so re-saving an unchanged question is not a duplicate. Example: "Client Name"
        /// against another ask's "client name" counts as a duplicate.
        /// </summary>
        private bool IsQuestionAlreadyExists(LeapAsk ask)
        {
            var questionName = ask.Name.ToLower();
            return _leapAskService.GetAsks().Any(a => a.Name.ToLower() == questionName && a.Id != ask.Id);
        }

        /// <summary>
        /// Looks only at top-level nodes of Tree with TypeName GROUP_TYPE, using the same
        /// lowercase, other-Id rule as the question check.
        /// </summary>
        private bool IsGroupAlreadyExists(LeapAskGroup grp)
        {
            var groupName = grp.Name.ToLower();
            return Tree.Any(a => a.TypeName == GROUP_TYPE && a.Name.ToLower() == groupName && a.Id != grp.Id);
        }

        /// <summary>
        /// In add mode it creates the node, placing it at top level or inside Group; GroupedAsks is
        /// created on first use and Index -1 appends, while any other index must not exceed the
        /// collection count. In edit mode only the node name changes, since the node already holds
        /// this ask.
        /// </summary>
        private void UpdateTree(LeapAsk ask)
        {
            if (Action == "add")
            {
                CurrentItem = new LeapAskModel()
                {
                    Name = ask.Name,
                    Id = ask.Id,
                    TypeName = ASK_TYPE,
                    GroupId = Group == null ? null : Group.Id,
                    Parent = Group,
                    SourceLeapAsk = ask
                };
                if (Group == null)
                {
                    if (Index == -1)
                    {
                        Tree.Add(CurrentItem);
                    }
                    else
                    {
                        Tree.Insert(Index, CurrentItem);
                    }
                }
                else
                {
                    if (Group.GroupedAsks == null)
                    {
                        Group.GroupedAsks = new ObservableCollection<LeapAskModel>();
                    }
                    if (Index == -1)
                    {
                        Group.GroupedAsks.Add(CurrentItem);
                    }
                    else
                    {
                        Group.GroupedAsks.Insert(Index, CurrentItem);
                    }
                }
            }
            else
            {
                CurrentItem.Name = ask.Name;
            }
        }

        /// <summary>
        /// Runs only when the name differs from the loaded one. Content controls are split into
        /// repeating sections and the rest; ordinary controls are matched to this ask's AlbeRel
        /// field ids and table sections to its LeapTableField ids, both through the id parsed from
        /// each control's tag.
        /// </summary>
        private void UpdateContentControlsTitle(LeapAsk ask)
        {
            if (_originalName != ask.Name)
            {
                var document = _context.CurrentDocument;
                var contentControls = ContentControlUtils.GetAllContentControls(document.WordDocument);
                var repeatingSectionList = contentControls.Where(cc => cc.Type.Equals(WdContentControlType.wdContentControlRepeatingSection));
                var contentControlList = contentControls.ToList().Except(repeatingSectionList).ToList();

                var fields = _customXmlService.GetFields<AlbeRel>(document, a => a.Mapping == ask.Id).Select(a => a.Id).ToList();
                if (fields.Count > 0)
                {
                    var fieldsToRename = contentControlList.Where(cc => fields.Contains(ContentControlUtils.ParseIdOnTag(cc.Tag)));
                    foreach (var control in fieldsToRename)
                    {
                        control.Title = ask.Name;
                    }
                }

                var tableFields = _customXmlService.GetFields<LeapTableField>(document, a => a.Mapping == ask.Id).Select(a => a.Id).ToList();
                if (tableFields.Count > 0)
                {
                    var tableFieldsToRename = repeatingSectionList.Where(cc => tableFields.Contains(ContentControlUtils.ParseIdOnTag(cc.Tag)));
                    foreach (var tableCc in tableFieldsToRename)
                    {
                        // Repeating sections carry a prefixed title, e.g. an ask named Parties
                        // gives "RepeatingSection - Parties".
                        tableCc.Title = $"RepeatingSection - {ask.Name}";
                    }
                }
            }
        }

        #endregion

        #region Cancel

        /// <summary>
        /// Closes with a false dialog result; _leapAsk and the service are written only in the save
        /// path, so nothing needs undoing.
        /// </summary>
        private void ExecuteCancelCommand(Window window)
        {
            CloseWindow(window, false);
        }

        #endregion

        #region Add Text and Condition Parameter

        /// <summary>
        /// Opens the parameter dialog in add mode with the existing parameter names for uniqueness
        /// checks; it receives _eventAggregator, the same aggregator ParameterAdded is subscribed
        /// on.
        /// </summary>
        private void ExecuteAddTextParameterCommand()
        {
            var inputParameter = new InputParameterInput()
            {
                MappingInputContract = CreateMappingInputContract(null),
                Mode = "LeapAskPromptParameter",
                Action = "add",
                Parameter = null,
                WindowTitle = LocalisationUtils.GetResource("addEditQuestionWindow_OpenMappingWindowTextParameter_Title"),
                OtherParameterNames = PromptParameters.Select(a => a.ParameterName).ToList(),
                EventAggregator = _eventAggregator
            };

            _iuiApplicationFacadeService.ShowInputParametersDialog(inputParameter, null);
        }

        #endregion

        #region Mapping

        /// <summary>
        /// Restricts the source picker by editor type: Boolean and List allow only JS path and
        /// function sources with Boolean or Array data, anything else allows every source without a
        /// data-type limit. A saved ask excludes its own card link from the list, and a null or
        /// cancelled result leaves the mapping unchanged.
        /// </summary>
        private void ExecuteOpenMappingCommand()
        {
            _defaultAnswerMappingInput.CurrentDocument = _context.CurrentDocument;

            if (SelectedDefaultAnswerChoice == AnswerEditorType.Boolean)
            {
                _defaultAnswerMappingInput.AllowedBindingSources = new List<BindingSource> { BindingSource.LEAPJsPath, BindingSource.LEAPFunction };
                _defaultAnswerMappingInput.RestrictDataType = true;
                _defaultAnswerMappingInput.AllowedDataType = DataType.Boolean;
                _defaultAnswerMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditQuestionWindow_OpenMappingWindowBoolean_Title");
            }
            else if (SelectedDefaultAnswerChoice == AnswerEditorType.List)
            {
                _defaultAnswerMappingInput.AllowedBindingSources = new List<BindingSource> { BindingSource.LEAPJsPath, BindingSource.LEAPFunction }; 
                _defaultAnswerMappingInput.RestrictDataType = true;
                _defaultAnswerMappingInput.AllowedDataType = DataType.Array;
                _defaultAnswerMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditQuestionWindow_OpenMappingWindowList_Title");
            }
            else
            {
                _defaultAnswerMappingInput.AllowedBindingSources = BindingSourceUtil.GetAllBindingSources();
                _defaultAnswerMappingInput.RestrictDataType = false;
                _defaultAnswerMappingInput.AllowedDataType = null;
                _defaultAnswerMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditQuestionWindow_OpenMappingWindow_Title");
            }
            _defaultAnswerMappingInput.SelectedLeapValue = SelectedDefaultAnswerMapping;
            
            if (!string.IsNullOrWhiteSpace(_leapAsk.Id))
            {
                _defaultAnswerMappingInput.MappingToExcludeFromList = _leapAsk;
                _defaultAnswerMappingInput.MappingTypeToExclude = MappingType.LEAPAskCardLink;
            }

            var result = _iuiApplicationFacadeService.ShowMappingDialog(_defaultAnswerMappingInput);
            if (result?.IsCancelled == false)
            {
                SelectedDefaultAnswerMapping = result.SelectedMapping;
            }
        }

        /// <summary>
        /// Condition sources are unrestricted; picking an Undefined mapping removes the condition,
        /// so the test value is cleared to match.
        /// </summary>
        private void ExecuteOpenConditionalMappingCommand()
        {
            _conditionMappingInput.CurrentDocument = _context.CurrentDocument;
            _conditionMappingInput.RestrictDataType = false;
            _conditionMappingInput.AllowedDataType = null;
            _conditionMappingInput.SelectedLeapValue = SelectedConditionMapping;
            _conditionMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditQuestionWindow_ConditionalMappingWindow_Title");
            _conditionMappingInput.AllowedBindingSources = BindingSourceUtil.GetAllBindingSources();

            if (!string.IsNullOrWhiteSpace(_leapAsk?.Id))
            {
                _conditionMappingInput.MappingToExcludeFromList = _leapAsk;
                _conditionMappingInput.MappingTypeToExclude = MappingType.LEAPAskCardLink;
            }

            var result = _iuiApplicationFacadeService.ShowMappingDialog(_conditionMappingInput);
            if (result?.IsCancelled == false)
            {
                SelectedConditionMapping = result.SelectedMapping;

                if (SelectedConditionMapping.MappingType == MappingType.Undefined)
                {
                    ConditionTestValue = string.Empty;
                }
            }
        }

        /// <summary>
        /// Builds the mapping input for prompt-parameter dialogs; it allows every source except
        /// none, preselects the given mapping and hides this ask's own card link once it has an Id.
        /// </summary>
        private MappingInputContract CreateMappingInputContract(LeapValue selectedMapping)
        {
            var mappingInputContract = new MappingInputContract()
            {
                ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
                CurrentDocument = _context.CurrentDocument,
                SelectedLeapValue = selectedMapping,
                AllowedBindingSources = BindingSourceUtil.GetAllBindingSourcesExceptNone()
            };

            if (!string.IsNullOrWhiteSpace(_leapAsk?.Id))
            {
                mappingInputContract.MappingToExcludeFromList = _leapAsk;
                mappingInputContract.MappingTypeToExclude = MappingType.LEAPAskCardLink;
            }

            return mappingInputContract;
        }

        #endregion

        #region Prompt Parameter 

        /// <summary>
        /// Removes every occurrence of the parameter's display text from the prompt before dropping
        /// the facade; a parameter must be selected.
        /// </summary>
        private void ExecuteDeletePromptParameterCommand()
        {
            Text = _text.Replace(_selectedPromptParameter.ParameterNameDisplay, "");
            PromptParameters.Remove(_selectedPromptParameter);
        }

        /// <summary>
        /// Resets the selection through the backing field, so no change notification is raised for
        /// SelectedAnswerOption. One empty row is added back when the last option is removed, so
        /// the grid is never empty.
        /// </summary>
        private void ExecuteDeleteOptionItemCommand()
        {
            if (_selectedAnswerOption != null)
            {
                AnswerOptions.Remove(_selectedAnswerOption);
                _selectedAnswerOption = AnswerOptions.FirstOrDefault();
                if (AnswerOptions.Count == 0)
                {
                    AnswerOptions.Add(new OptionItemModel());
                }
            }
        }

        /// <summary>
        /// Other names exclude the edited parameter so keeping its own name passes uniqueness; the
        /// dialog's result comes back through QuestionPromptParameterUpdatedEvent to
        /// ParameterUpdated, which applies it to SelectedPromptParameter.
        /// </summary>
        private void ExecuteEditPromptParameterCommand()
        {
            var oldPromptParamName = SelectedPromptParameter.ParameterNameDisplay;
            var promptParameter = SelectedPromptParameter.ToLeapAskPromptParameter();
            var otherParameterNames = PromptParameters.Where(a => a.ParameterName != promptParameter.ParameterName).Select(a => a.ParameterName).ToList();
            
            var inputParameter = new InputParameterInput()
            {
                MappingInputContract = CreateMappingInputContract(promptParameter.MappingValue),
                Mode = "LeapAskPromptParameter",
                Action = "edit",
                Parameter = promptParameter,
                OtherParameterNames = otherParameterNames,
                WindowTitle = LocalisationUtils.GetResource("addEditQuestionWindow_OpenMappingWindowTextParameter_Title"),
                EventAggregator = _eventAggregator
            };

            _iuiApplicationFacadeService.ShowInputParametersDialog(inputParameter, null);
        }

        #endregion

        #region Validation

        /// <summary>
        /// Checks run in order and stop at the first failure: name, text, then either a defined
        /// source mapping when the default comes from a field, or at least two options for a static
        /// list. The missing-source message depends on the editor type. Example: a static Radio
        /// question with one option fails the minimum-choices check.
        /// </summary>
        public void ValidateInput()
        {
            var valid = true;

            if (string.IsNullOrWhiteSpace(_name))
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_NameRequired_Error"));

            if (string.IsNullOrWhiteSpace(_text))
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_TextRequired_Error"));

            if (IsDefaultFromFieldChecked)
            {
                if (SelectedDefaultAnswerMapping == null)
                {
                    valid = false;
                }
                else if (SelectedDefaultAnswerMapping.MappingType == MappingType.Undefined)
                {
                    valid = false;
                }

                if (!valid)
                {
                    var selectedAnswerChoiceType = InferAnswerTypeByUIControlType(SelectedUIControlType);

                    if (selectedAnswerChoiceType == AnswerEditorType.List)
                    {
                        throw new ValidationException(LocalisationUtils.GetResource("messageBox_SelectADataSource_Error"));
                    }
                    else if (selectedAnswerChoiceType == AnswerEditorType.Boolean)
                    {
                        throw new ValidationException(LocalisationUtils.GetResource("messageBox_SelectADataSourceForCheckBox_Error"));
                    }

                    throw new ValidationException(LocalisationUtils.GetResource("messageBox_SelectADataSourceForDefaultAnswer_Error"));
                }
            }
            else if (InferAnswerTypeByUIControlType(SelectedUIControlType) == AnswerEditorType.List && AnswerOptions.Count < 2)
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_InputMinChoices_Error"));
            }
        }

        #endregion

        #region Create LeapAsk

        /// <summary>
        /// Validates first, so a failure leaves _leapAsk untouched; otherwise copies every bindable
        /// value into _leapAsk. An unknown control key falls back to Text, and AnswerType follows
        /// the same multi/single rule as GetAnswerType.
        /// </summary>
        public void CreateAsk()
        {
            ValidateInput();

            _leapAsk.IsModified = true;
            _leapAsk.Name = _name;
            _leapAsk.Prompt = _text;
            // A blank ID means a new ask and gets a new GUID; otherwise the loaded Id is kept.
            _leapAsk.Id = string.IsNullOrWhiteSpace(ID) ? Guid.NewGuid().ToString() : ID;
            if (Action == "add")
            {
                // GroupId is set only on add; an edited ask keeps the group it was loaded with.
                _leapAsk.GroupId = Group != null ? Group.Id : string.Empty;
            }

            if (Enum.TryParse(SelectedUIControlType, out LeapAskUIType result))
            {
                _leapAsk.UIType = result;
            }
            else
            {
                _leapAsk.UIType = LeapAskUIType.Text;
            }

            _leapAsk.AnswerType = _leapAsk.UIType == LeapAskUIType.CheckboxList || _leapAsk.UIType == LeapAskUIType.MultiSelect
                ? LeapAskAnswerType.OptionMultiple : LeapAskAnswerType.OptionSingle;

            var inferredAnswerType = InferAnswerTypeByUIControlType(SelectedUIControlType);

            //Either a list select or a checkbox list
            if (inferredAnswerType == AnswerEditorType.List)
            {
                // List questions clear the stored value and static default; defaults live on the
                // options or come from the options mapping.
                _leapAsk.Value = null;

                _leapAsk.DefaultValue = string.Empty;
                if (IsStaticDefaultChecked)
                {
                    var defaultCount = 0;
                    var options = new BindingList<OptionItem>();
                    foreach (var option in AnswerOptions)
                    {
                        // Every static choice needs text, and a single-answer list may mark at
                        // most one default.
                        if (string.IsNullOrWhiteSpace(option.Text))
                        {
                            throw new ValidationException(LocalisationUtils.GetResource("messageBox_ChoiceText_Error"));
                        }
                        if (option.IsDefault)
                        {
                            defaultCount++;
                        }

                        options.Add(option.ToOptionItem());
                    }

                    if (_leapAsk.AnswerType == LeapAskAnswerType.OptionSingle && defaultCount > 1)
                    {
                        throw new ValidationException(LocalisationUtils.GetResource("messageBox_AnswerCount_Error"));
                    }

                    _leapAsk.Options = options;
                    _leapAsk.OptionsMapping = null;
                }
                else
                {
                    _leapAsk.Options = new BindingList<OptionItem>();
                    _leapAsk.OptionsMapping = _selectedDefaultAnswerMapping;
                }
            }
            else
            {
                //Either a text box, a date or a single checkbox
                _leapAsk.Options = new BindingList<OptionItem>();
                _leapAsk.OptionsMapping = null;

                //Static default
                if (IsStaticDefaultChecked)
                {
                    // The stored static default depends on the control key; DefaultTextAnswer gets
                    // an Undefined placeholder so LoadLeapAsk returns to the static section.
                    _leapAsk.DefaultValue = DetermineDefaultAnswer(SelectedUIControlType);
                    _leapAsk.DefaultTextAnswer = new LeapValue() { MappingType = MappingType.Undefined };
                }
                //Default from source
                else
                {
                    _leapAsk.DefaultValue = string.Empty;
                    _leapAsk.DefaultTextAnswer = _selectedDefaultAnswerMapping;
                }
            }

            _leapAsk.PromptWithParameters = _text;

            if (_promptParameters != null && _promptParameters.Count > 0)
            {
                _leapAsk.PromptParameters = _promptParameters.Select(a => a.ToLeapAskPromptParameter()).ToList();
            }
            else
            {
                _leapAsk.PromptParameters = new List<LeapAskPromptParameter>();
            }

            _leapAsk.Condition = SelectedConditionMapping;
            // Condition values are written unless the mapping is Undefined, so a null condition
            // mapping also writes them. IsEmpty is stored as "[NOTEMPTY]", IsNotEmpty as "",
            // IsNotEqualTo as the typed test value; LoadLeapAsk reverses this encoding.
            if (_leapAsk.Condition?.MappingType != MappingType.Undefined)
            {
                _leapAsk.ConditionTestValue = SelectedConditionType == ConditionType.IsEmpty ? "[NOTEMPTY]" : SelectedConditionType == ConditionType.IsNotEmpty ? "" : _conditionTestValue;
                _leapAsk.ConditionUnmetDisplay = SelectedDisplayModeIfConditionMet;
            }

            // Every saved ask is marked displayed and Visible; conditional hiding uses
            // ConditionUnmetDisplay.
            _leapAsk.Display = true;
            _leapAsk.DisplayType = AskDisplayMode.Visible;
        }

        /// <summary>
        /// Maps lowercase type names to DataType; any other string, including null, yields String.
        /// </summary>
        private DataType GetLeapDataType(string selectedDataType)
        {
            switch (selectedDataType)
            {
                case "string":
                    return DataType.String;
                case "number":
                    return DataType.Number;
                case "boolean":
                    return DataType.Boolean;
                case "array":
                    return DataType.Array;
                default:
                    return DataType.String;
            };
        }

        /// <summary>
        /// Groups control keys into editor types; null or unknown keys count as Text.
        /// </summary>
        private AnswerEditorType InferAnswerTypeByUIControlType(string selectedUIControlType)
        {
            switch (selectedUIControlType)
            {
                case "Text":
                case "TextArea":
                    return AnswerEditorType.Text;
                case "Date":
                    return AnswerEditorType.Date;
                case "SingleCheckbox":
                    return AnswerEditorType.Boolean;
                case "Select":
                case "Radio":
                case "CheckboxList":
                case "MultiSelect":
                    return AnswerEditorType.List;
                default:
                    return AnswerEditorType.Text;
            };
        }

        /// <summary>
        /// Date uses the current culture's short date pattern, which LoadLeapAsk parses back with
        /// the current culture. Multi-select lists store an empty string, and text-like and single
        /// lists store DefaultAnswer, which may be null.
        /// </summary>
        private string DetermineDefaultAnswer(string selectedUIControlType)
        {
            switch (selectedUIControlType)
            {
                case "Date":
                    return DefaultDate.HasValue ? DefaultDate.Value.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) : string.Empty;
                case "SingleCheckbox":
                    // The stored checkbox value is derived from the "checked" flag, which
                    // loading also sets.
                    return DefaultCheckboxStateChecked ? "true" : "false";
                case "CheckboxList":
                case "MultiSelect":
                    return string.Empty;
                case "Text":
                case "TextArea":
                case "Select":
                case "Radio":
                default:
                    return DefaultAnswer;
            };
        }

        /// <summary>
        /// Passes the changed field list straight to the custom XML service; a null list is
        /// forwarded unchanged.
        /// </summary>
        public void MergeDocumentContentControls(ITalveRexumentInfo documentInfo, List<string> changedFields = null)
        {
            _customXmlService.UpdateFields(documentInfo, changedFields);
        }

        #endregion

        #region Helpers

        /// <summary>
        /// WPF allows setting DialogResult only on a window opened with ShowDialog; otherwise it
        /// throws InvalidOperationException.
        /// </summary>
        private void CloseWindow(Window window, bool result)
        {
            window.DialogResult = result;
            window.Close();
        }

        /// <summary>
        /// Reloads the asks after saving and copies Prompt from the first whose name matches
        /// exactly (case-sensitive), so _leapAsk reflects what the service stored.
        /// </summary>
        private void FillPromptValue(LeapAsk currentLeapAsk)
        {
            _leapAskList = _leapAskService.GetAsks();
            var leapAskItem = _leapAskList.Where(x => x.Name == currentLeapAsk.Name).FirstOrDefault();
            if (leapAskItem != null)
            {
                _leapAsk.Prompt = leapAskItem.Prompt;
            }
        }

        #endregion

        /// <summary>
        /// DialogInit starts in Question mode; this switches the visible tab.
        /// </summary>
        public void ChangeDialogMode(QuestionDialogMode newMode)
        {
            Mode = newMode;
        }
    }
}
