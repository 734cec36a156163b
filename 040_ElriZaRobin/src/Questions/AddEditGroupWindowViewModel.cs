/*
 * Backs the dialog that adds or edits a question group: its name, its text with embedded prompt
 * parameters, and an optional display condition bound to a mapping. DialogInit takes the document
 * context, the shared tree and the current item, then loads either the item's existing group
 * object or a new one into the bindable properties through LoadLeapAskGroup. Prompt parameters are
 * created and changed in a separate dialog; its results come back through event-aggregator events
 * that ParameterAdded and ParameterUpdated handle, and these also splice the parameter names into
 * Text. Saving writes the properties back onto the group, rejects a duplicate group name, places
 * the group in the tree, rewrites the stored group list with indexes taken from tree positions,
 * and refreshes the matching document fields. On any failure it reports the error and rolls back
 * the tree and the stored groups.
 */
namespace ElriZa.Robin.Questions
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel.DataAnnotations;
    using System.Drawing;
    using System.Linq;
    using System.Windows;
    using ElriZa.Content;
    using ElriZa.Content.Contracts.Models;
    using ElriZa.Content.Models;
    using ElriZa.Robin.Common;
    using ElriZa.Robin.Common.Localisation;
    using ElriZa.Robin.Common.Mapping;
    using ElriZa.Robin.Common.QuestionsList;
    using ElriZa.Robin.Facade;
    using ElriZa.Robin.InputParameter;
    using ElriZa.Robin.Mapping;
    using ElriZa.Robin.Questions.AddEdit;
    using ElriZa.Robin.Utility;
    using ElriZa.Services;
    using ElriZa.Services.Contracts;
    using ElriZa.Services.DI;
    using ElriZa.Services.Logging;
    using ElriZa.Services.Utils;
    using Prism.Commands;
    using Prism.Events;
    using Prism.Mvvm;
    using DataType = ElriZa.Content.Contracts.Models.DataType;

    public partial class AddEditGroupWindowViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private ILeapAskService _leapAskService;
        private IContext _context;
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private readonly string _applicationName;
        /// <summary>
        /// The constructor assigns the same MappingInput instance to this field and to
        /// _conditionMappingInput. Each mapping command therefore resets every setting it relies on
        /// before it opens the dialog, because the other command may have changed them.
        /// </summary>
        private readonly MappingInput _defaultAnswerMappingInput;
        private readonly MappingInput _conditionMappingInput;
        private readonly IEventAggregator _eventAggregator;
        private const string ASK_TYPE = "ask";
        /// <summary>
        /// Marks the Tree nodes that represent groups. The duplicate-name check and both reindexing
        /// loops only look at nodes of this type.
        /// </summary>
        private const string GROUP_TYPE = "group";
        private Icon _windowIcon;
        private string _mode;
        private string _titleResource;
        private string _headerResource;
        private string _nameResource;
        private string _textResource;
        private string _textParameterResource;
        private string _conditionResource;
        private string _conditionInstructionsResource;
        private string _ifResource;
        private string _thenResource;
        private string _saveButtonResource;
        private string _cancelButtonResource;
        private string _nameColumnResource;
        private string _sourceColumnResource;
        private string _editPromptParameterResource;
        private string _deletePromptParameterResource;
        private string _iD;
        private string _text;
        private string _name;
        private string _conditionTestValue;
        private AnswerEditorType _selectedDefaultAnswerChoice;
        /// <summary>
        /// Used when the group has no condition or no stored display mode, so a new or
        /// unconditioned group starts as Disabled.
        /// </summary>
        private AskDisplayMode _selectedDisplayModeIfConditionMet = AskDisplayMode.Disabled;
        private DefaultAnswerType _selectedDefaultAnswerType;
        private ObservableCollection<OptionItemModel> _answerOptions = new ObservableCollection<OptionItemModel>();
        private OptionItemModel _selectedAnswerOption;
        /// <summary>
        /// Placeholder value with NoMapping, so the default-answer mapping dialog always receives a
        /// non-null current selection.
        /// </summary>
        private LeapValue _selectedDefaultAnswerMapping = new LeapValue() { DisplayName = LocalisationUtils.GetResource("addEditGroupWindow_SelectedDefaultAnswerMapping_DisplayValue"), MappingType = MappingType.NoMapping };
        private LeapValue _selectedConditionMapping;
        private ObservableCollection<PromptParameterFacade> _promptParameters = new ObservableCollection<PromptParameterFacade>();
        private PromptParameterFacade _selectedPromptParameter;
        private ConditionType _selectedConditionType;
        private bool _defaultCheckboxStateUnchecked = true;
        private bool _defaultCheckboxStateChecked;
        private bool _isStaticDefaultChecked = true;
        private bool _isDefaultFromFieldChecked;
        /// <summary>
        /// The group being edited. In edit mode LoadLeapAskGroup receives
        /// CurrentItem.SourceLeapAskGroup, so this is that same object and saving changes it in
        /// place. That is why ExecuteSaveCommand copies it first.
        /// </summary>
        private LeapAskGroup _leapAskGroup;

        /// <summary>
        /// The mapping input and event aggregator come from the caller. Subscribing here means that
        /// parameter dialogs opened later through the same aggregator update this view model.
        /// </summary>
        public AddEditGroupWindowViewModel(IUIApplicationFacadeService iuiApplicationFacadeService, MappingInput mappingInput, IEventAggregator eventAggregator)
        {
            _logger = LoggerFactory.Create<AddEditGroupWindowViewModel>();
            _eventAggregator = eventAggregator;
            _iuiApplicationFacadeService = iuiApplicationFacadeService;
            _defaultAnswerMappingInput = mappingInput;
            _conditionMappingInput = mappingInput;
            var appMetaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _applicationName = appMetaOptions.ApplicationName;
            InitCommands();
            // These handlers receive the result of the input-parameter dialog.
            // ShowInputParametersDialog's return value is never read.
            _eventAggregator.GetEvent<QuestionPromptParameterAddedEvent>().Subscribe(ParameterAdded);
            _eventAggregator.GetEvent<QuestionPromptParameterUpdatedEvent>().Subscribe(ParameterUpdated);
            InitConditionTypes();
            InitConditionActionTypes();
        }

        private void InitCommands()
        {
            SaveCommand = new DelegateCommand<Window>(ExecuteSaveCommand);
            CancelCommand = new DelegateCommand<Window>(ExecuteCancelCommand);
            AddTextParameterCommand = new DelegateCommand(ExecuteAddTextParameterCommand);
            OpenMappingCommand = new DelegateCommand(ExecuteOpenMappingCommand);
            OpenConditionalMappingCommand = new DelegateCommand(ExecuteOpenConditionalMappingCommand);
            DeletePromptParameterCommand = new DelegateCommand(ExecuteDeletePromptParameterCommand);
            EditPromptParameterCommand = new DelegateCommand(ExecuteEditPromptParameterCommand);
            DeleteOptionItemCommand = new DelegateCommand(ExecuteDeleteOptionItemCommand);
        }

        /// <summary>
        /// The three condition choices offered in the view, keyed by enum, with localised labels.
        /// LoadLeapAskGroup and CreateAskGroup translate the chosen key to and from
        /// ConditionTestValue.
        /// </summary>
        private void InitConditionTypes()
        {
            ConditionTypes = new Dictionary<ConditionType, string>
                                 {
                                     { ConditionType.IsNotEqualTo, LocalisationUtils.GetResource("addEditGroupWindow_ConditionType_IsNotEqualTo_DisplayValue") },
                                     { ConditionType.IsEmpty, LocalisationUtils.GetResource("addEditGroupWindow_ConditionType_IsEmpty_DisplayValue") },
                                     { ConditionType.IsNotEmpty, LocalisationUtils.GetResource("addEditGroupWindow_ConditionType_IsNotEmpty_DisplayValue") },
                                 };
        }


        /// <summary>
        /// Only Hidden and Disabled are offered as condition outcomes. CreateAskGroup sets the
        /// group's own DisplayType to Visible separately.
        /// </summary>
        private void InitConditionActionTypes()
        {
            ConditionActionTypes = new Dictionary<AskDisplayMode, string>
            {
                { AskDisplayMode.Hidden, LocalisationUtils.GetResource("addEditGroupWindow_ConditionActionType_Hidden_DisplayValue") },
                { AskDisplayMode.Disabled, LocalisationUtils.GetResource("addEditGroupWindow_ConditionActionType_Disabled_DisplayValue") },
            };
        }

        /// <summary>
        /// Handles a newly created prompt parameter: it adds a row for it and appends its display
        /// name to the text. A null payload is ignored.
        /// </summary>
        private void ParameterAdded(LeapAskPromptParameter param)
        {
            if (param == null)
            {
                return;
            }

            PromptParameters.Add(new PromptParameterFacade(param));
            // Appends with a separating space. For example, Text "Enter details" and display name
            // "X" give "Enter details X". When Text is null, C# treats it as empty, so the result
            // is " X".
            this.Text = Text + " " + param.ParameterNameDisplay;
        }

        /// <summary>
        /// Handles an edited prompt parameter. It applies the change to the row that is currently
        /// selected, so SelectedPromptParameter must still be the row whose edit dialog was opened.
        /// </summary>
        private void ParameterUpdated(LeapAskPromptParameter param)
        {
            if (param == null)
            {
                return;
            }

            // If nothing is selected, or the selection is not in the list, currentParam is null
            // and the update is dropped.
            var currentParam = PromptParameters.Where(n => n == SelectedPromptParameter).FirstOrDefault();
            if (currentParam != null)
            {
                var initialParameterName = currentParam.ParameterName;
                currentParam.ParameterName = param.ParameterName;
                currentParam.MappingValue = param.MappingValue;
                // The row object is changed in place, so this notification and the re-selection
                // prompt the bound list to show the new name and mapping.
                RaisePropertyChanged("PromptParameters");
                SelectedPromptParameter = currentParam;

                // Replaces every occurrence of the old parameter name in the text. For example,
                // renaming "Alpha" to "Beta" turns "Hello Alpha" into "Hello Beta". This uses
                // ParameterName, while deletion uses ParameterNameDisplay.
                this.Text = Text.Replace(initialParameterName, SelectedPromptParameter.ParameterName);
            }
        }

        public DelegateCommand AddTextParameterCommand { get; private set; }

        public DelegateCommand AddConditionMappingCommand { get; private set; }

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
        /// Fixed at construction by InitConditionTypes. The selected key is held in
        /// SelectedConditionType.
        /// </summary>
        public Dictionary<ConditionType, string> ConditionTypes { get; set; }

        public Dictionary<AskDisplayMode, string> ConditionActionTypes { get; set; }


        /// <summary>
        /// Must be called before the dialog is used. It resolves the document-specific ask service
        /// and the custom XML service from the context, then fills the properties from the group
        /// being edited or from a new group.
        /// </summary>
        public void DialogInit(AddEditQuestionWindowInput dialogParams)
        {
            _context = dialogParams.CurrentDocumentContext;
            _documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();
            // The ask service is bound to the current Word document. The methods that read or save
            // groups use this document's store.
            _leapAskService = _documentDataServicesFactory.GetILeapAskServiceInstance(_context.CurrentDocument.WordDocument);
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            WindowIcon = _context.WindowIcon;
            // Sets the default (add) title first. The edit branch below then overrides
            // TitleResource, so swapping these steps would always show the add title.
            SetLocalisationResources();

            if (dialogParams != null)
            {
                Action = dialogParams.Action;
                Mode = dialogParams.Mode;
                CurrentItem = dialogParams.CurrentItem;
                Tree = dialogParams.Tree;
                Group = dialogParams.Group;
                Index = dialogParams.NextIndex;

                // Action is compared as the literal "edit". Any other value loads an empty group.
                if (Action == "edit")
                {
                    TitleResource = LocalisationUtils.GetResource("addEditGroupWindow_Edit_Title");
                    LoadLeapAskGroup(CurrentItem.SourceLeapAskGroup);
                }
                else
                {
                    // A new group has an empty Id. Later this makes CreateAskGroup take
                    // NextItemIndex and generate a new Guid.
                    var _leapAskGroup = new LeapAskGroup();
                    LoadLeapAskGroup(_leapAskGroup);
                }
            }
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("addEditGroupWindow_Title");
            HeaderResource = LocalisationUtils.GetResource("addEditGroupWindow_Header_Label");
            NameResource = LocalisationUtils.GetResource("addEditGroupWindow_Name_Label");
            TextResource = LocalisationUtils.GetResource("addEditGroupWindow_Text_Label");
            TextParameterResource = LocalisationUtils.GetResource("addEditGroupWindow_TextParameter_Label");
            ConditionResource = LocalisationUtils.GetResource("addEditGroupWindow_ConditionHeader_Label");
            ConditionInstructionsResource = LocalisationUtils.GetResource("addEditGroupWindow_ConditionInstructions_Label");
            IfResource = LocalisationUtils.GetResource("addEditGroupWindow_If_Label");
            ThenResource = LocalisationUtils.GetResource("addEditGroupWindow_Then_Label");
            SaveButtonResource = LocalisationUtils.GetResource("addEditGroupWindow_SaveButton_Label");
            CancelButtonResource = LocalisationUtils.GetResource("addEditGroupWindow_CancelButton_Label");
            NameColumnResource = LocalisationUtils.GetResource("addEditGroupWindow_NameColumn_Label");
            SourceColumnResource = LocalisationUtils.GetResource("addEditGroupWindow_SourceColumn_Label");
            EditPromptParameterResource = LocalisationUtils.GetResource("addEditGroupWindow_PromptParameterContextMenuEdit_Label");
            DeletePromptParameterResource = LocalisationUtils.GetResource("addEditGroupWindow_PromptParameterContextMenuDelete_Label");
        }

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

        public string Mode
        {
            get
            {
                return _mode;
            }

            set
            {
                SetProperty(ref _mode, value);
            }
        }

        public string TitleResource
        {
            get
            {
                return _titleResource;
            }

            set
            {
                SetProperty(ref _titleResource, value);
            }
        }

        public string HeaderResource
        {
            get
            {
                return _headerResource;
            }

            set
            {
                SetProperty(ref _headerResource, value);
            }
        }

        public string NameResource
        {
            get
            {
                return _nameResource;
            }

            set
            {
                SetProperty(ref _nameResource, value);
            }
        }

        public string TextResource
        {
            get
            {
                return _textResource;
            }

            set
            {
                SetProperty(ref _textResource, value);
            }
        }

        public string TextParameterResource
        {
            get
            {
                return _textParameterResource;
            }

            set
            {
                SetProperty(ref _textParameterResource, value);
            }
        }

        public string ConditionResource
        {
            get
            {
                return _conditionResource;
            }

            set
            {
                SetProperty(ref _conditionResource, value);
            }
        }

        public string ConditionInstructionsResource
        {
            get
            {
                return _conditionInstructionsResource;
            }

            set
            {
                SetProperty(ref _conditionInstructionsResource, value);
            }
        }

        public string IfResource
        {
            get
            {
                return _ifResource;
            }

            set
            {
                SetProperty(ref _ifResource, value);
            }
        }

        public string ThenResource
        {
            get
            {
                return _thenResource;
            }

            set
            {
                SetProperty(ref _thenResource, value);
            }
        }


        public string SaveButtonResource
        {
            get
            {
                return _saveButtonResource;
            }

            set
            {
                SetProperty(ref _saveButtonResource, value);
            }
        }

        public string CancelButtonResource
        {
            get
            {
                return _cancelButtonResource;
            }

            set
            {
                SetProperty(ref _cancelButtonResource, value);
            }
        }

        public string NameColumnResource
        {
            get
            {
                return _nameColumnResource;
            }

            set
            {
                SetProperty(ref _nameColumnResource, value);
            }
        }

        public string SourceColumnResource
        {
            get
            {
                return _sourceColumnResource;
            }

            set
            {
                SetProperty(ref _sourceColumnResource, value);
            }
        }

        public string EditPromptParameterResource
        {
            get
            {
                return _editPromptParameterResource;
            }

            set
            {
                SetProperty(ref _editPromptParameterResource, value);
            }
        }

        public string DeletePromptParameterResource
        {
            get
            {
                return _deletePromptParameterResource;
            }

            set
            {
                SetProperty(ref _deletePromptParameterResource, value);
            }
        }

        /// <summary>
        /// Set from the dialog input and tested against "edit" and "add". RevertChanges treats
        /// every value other than "add" as an edit.
        /// </summary>
        public string Action { get; set; }

        public LeapAskModel Group { get; set; }

        public LeapAskModel CurrentItem { get; set; }

        /// <summary>
        /// Tree position where a new group node is inserted. A value of -1 appends it instead, as
        /// UpdateTree shows.
        /// </summary>
        public int Index { get; set; }

        /// <summary>
        /// Shared list of tree nodes from the caller. Saving inserts into this list, and its order
        /// becomes the stored Index of each group.
        /// </summary>
        public ObservableCollection<LeapAskModel> Tree { get; set; }

        /// <summary>
        /// Index given to a group that has no Id yet when CreateAskGroup runs. PersistGroups then
        /// overwrites it with the tree position if the group is in the tree.
        /// </summary>
        public int NextItemIndex { get; set; }

        public string ID
        {
            get
            {
                return _iD;
            }

            set
            {
                SetProperty(ref _iD, value);
            }
        }

        public string Text
        {
            get
            {
                return _text;
            }

            set
            {
                SetProperty(ref _text, value);
            }
        }

        public string Name
        {
            get
            {
                return _name;
            }

            set
            {
                SetProperty(ref _name, value);
            }
        }

        public string ConditionTestValue
        {
            get
            {
                return _conditionTestValue;
            }

            set
            {
                SetProperty(ref _conditionTestValue, value);
            }
        }

        /// <summary>
        /// Chooses which binding sources and data type the default-answer mapping dialog allows;
        /// see ExecuteOpenMappingCommand.
        /// </summary>
        public AnswerEditorType SelectedDefaultAnswerChoice
        {
            get
            {
                return _selectedDefaultAnswerChoice;
            }

            set
            {
                SetProperty(ref _selectedDefaultAnswerChoice, value);
            }
        }

        public AskDisplayMode SelectedDisplayModeIfConditionMet
        {
            get
            {
                return _selectedDisplayModeIfConditionMet;
            }

            set
            {
                SetProperty(ref _selectedDisplayModeIfConditionMet, value);
            }
        }

        public DefaultAnswerType SelectedDefaultAnswerType
        {
            get
            {
                return _selectedDefaultAnswerType;
            }

            set
            {
                SetProperty(ref _selectedDefaultAnswerType, value);
            }
        }

        public ObservableCollection<OptionItemModel> AnswerOptions
        {
            get
            {
                return _answerOptions;
            }

            set
            {
                SetProperty(ref _answerOptions, value);
            }
        }

        public OptionItemModel SelectedAnswerOption
        {
            get
            {
                return _selectedAnswerOption;
            }

            set
            {
                SetProperty(ref _selectedAnswerOption, value);
            }
        }

        public LeapValue SelectedDefaultAnswerMapping
        {
            get
            {
                return _selectedDefaultAnswerMapping;
            }

            set
            {
                SetProperty(ref _selectedDefaultAnswerMapping, value);
            }
        }

        /// <summary>
        /// Never null after LoadLeapAskGroup, which uses a NoMapping placeholder when the group has
        /// no condition. A NoMapping value means the group is unconditioned.
        /// </summary>
        public LeapValue SelectedConditionMapping
        {
            get
            {
                return _selectedConditionMapping;
            }

            set
            {
                SetProperty(ref _selectedConditionMapping, value);
            }
        }

        public ObservableCollection<PromptParameterFacade> PromptParameters
        {
            get
            {
                return _promptParameters;
            }
            set
            {
                SetProperty(ref _promptParameters, value);
            }
        }

        /// <summary>
        /// Target of the edit and delete commands, and the row that ParameterUpdated changes.
        /// </summary>
        public PromptParameterFacade SelectedPromptParameter
        {
            get
            {
                return _selectedPromptParameter;
            }
            set
            {
                SetProperty(ref _selectedPromptParameter, value);
            }
        }

        /// <summary>
        /// Together with ConditionTestValue, this is encoded into the group's ConditionTestValue on
        /// save.
        /// </summary>
        public ConditionType SelectedConditionType {
          get {
            return _selectedConditionType;
          }
          set {
            SetProperty(ref _selectedConditionType, value);
          }
        }
        public bool DefaultCheckboxStateUnchecked
        {
            get
            {
                return _defaultCheckboxStateUnchecked;
            }
            set
            {
                SetProperty(ref _defaultCheckboxStateUnchecked, value);
            }
        }
        public bool DefaultCheckboxStateChecked
        {
            get
            {
                return _defaultCheckboxStateChecked;
            }
            set
            {
                SetProperty(ref _defaultCheckboxStateChecked, value);
            }
        }

        public bool IsStaticDefaultChecked
        {
            get
            {
                return _isStaticDefaultChecked;
            }
            set
            {
                SetProperty(ref _isStaticDefaultChecked, value);
            }
        }
        public bool IsDefaultFromFieldChecked
        {
            get
            {
                return _isDefaultFromFieldChecked;
            }
            set
            {
                SetProperty(ref _isDefaultFromFieldChecked, value);
            }
        }

        /// <summary>
        /// Copies a group into the bindable properties. Both collections are cleared first so that
        /// a second load doesn't keep rows from the previous group.
        /// </summary>
        public void LoadLeapAskGroup(LeapAskGroup leapAskGroup)
        {
            this._leapAskGroup = leapAskGroup;
            PromptParameters.Clear();
            AnswerOptions.Clear();
            ID = _leapAskGroup.Id;
            Name = _leapAskGroup.Name;
            Text = _leapAskGroup.Text;

            // A condition counts only when it exists and has a real mapping. Otherwise the
            // placeholder and defaults below are used, so the view never binds to a null
            // condition.
            if (_leapAskGroup.Condition != null && _leapAskGroup.Condition.MappingType != MappingType.NoMapping)
            {
              SelectedConditionMapping = _leapAskGroup.Condition;
              ConditionTestValue = _leapAskGroup.ConditionTestValue;
              // Decodes the stored test value. "[NOTEMPTY]" gives IsEmpty, an empty string gives
              // IsNotEmpty, and anything else (for example "Yes") gives IsNotEqualTo with that
              // value. CreateAskGroup encodes in the opposite direction, so the choice survives a
              // load and save.
              SelectedConditionType = _leapAskGroup.ConditionTestValue == "[NOTEMPTY]" ? ConditionType.IsEmpty : ConditionTestValue == "" ? ConditionType.IsNotEmpty : ConditionType.IsNotEqualTo;
              // A stored display mode wins. A condition without one falls back to Disabled.
              SelectedDisplayModeIfConditionMet = _leapAskGroup.ConditionUnmetDisplay.HasValue ? _leapAskGroup.ConditionUnmetDisplay.Value : AskDisplayMode.Disabled;
            }
            else
            {
              // Same placeholder text as the default-answer mapping, with NoMapping.
              // CreateAskGroup's check recognises it as "no condition".
              SelectedConditionMapping = new LeapValue() { DisplayName = LocalisationUtils.GetResource("addEditGroupWindow_SelectedDefaultAnswerMapping_DisplayValue"), MappingType = MappingType.NoMapping };
              ConditionTestValue = string.Empty;
              SelectedDisplayModeIfConditionMet = AskDisplayMode.Disabled;
            }

            // Groups without a parameter list load with an empty PromptParameters collection
            // rather than failing.
            if (this._leapAskGroup.PromptParameters != null)
            {
                foreach (var param in _leapAskGroup.PromptParameters)
                {
                    PromptParameters.Add(new PromptParameterFacade(param));
                }
            }
        }

        /// <summary>
        /// The save pipeline, in this order: build the group, check the name, update the tree,
        /// persist, refresh the document fields, close. Any exception in these steps is logged,
        /// shown, and undone by RevertChanges, and the window stays open.
        /// </summary>
        private void ExecuteSaveCommand(Window window)
        {
            // Only edits need a snapshot, because CreateAskGroup changes the loaded object in
            // place. An add is undone by removing the new group instead.
            object original = (Action == "edit") ? CopyOriginal() : null;
            try
            {
                // Runs validation and then fills the group, including a new Id. The duplicate
                // check below compares Ids, so it needs this step first.
                CreateAskGroup();

                // Runs before UpdateTree, so a new group is not yet in the tree and cannot match
                // itself.
                if (IsGroupAlreadyExists(_leapAskGroup))
                {
                    throw new ValidationException(LocalisationUtils.GetResource("messageBox_GroupDuplicatedNames_Error"));
                }

                UpdateTree(_leapAskGroup);
                PersistGroups(_leapAskGroup);
                // Only the fields keyed by this group's Id are passed to the XML service for
                // updating.
                MergeDocumentContentControls(this._context.CurrentDocument, new List<string> { "LEAPAskGroup/" + _leapAskGroup.Id });
                CloseWindow(window, true);
            }
            catch (AggregateException ex)
            {
                // Aggregate and validation failures are shown as expected errors. The final catch
                // shows any other failure as unexpected. All three roll back the same way.
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName);
                RevertChanges(original);
            }
            catch (ValidationException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName);
                RevertChanges(original);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, _applicationName);
                RevertChanges(original);
            }
        }

        /// <summary>
        /// Takes the copy before CreateAskGroup changes the group, so RevertChanges can put back
        /// the values as they were before the save attempt.
        /// </summary>
        private object CopyOriginal()
        {
            LeapAskGroup original = _leapAskGroup.Copy(false);
            return original;
        }

        /// <summary>
        /// Undoes a failed save. An add is removed from the stored list and the tree. An edit puts
        /// the snapshot object back on the tree node and re-saves it, replacing the changed group
        /// by Id.
        /// </summary>
        private void RevertChanges(object original)
        {
            if (Action == "add")
            {
                UndoAddGroupAction(_leapAskGroup);
            }
            else
            {
               // The snapshot replaces the changed object as the edited group, and it also becomes
               // the node's source group. This way the tree and later saves use the restored
               // values.
               this._leapAskGroup = (LeapAskGroup)original;
               this.CurrentItem.SourceLeapAskGroup = this._leapAskGroup;
               this.CurrentItem.Name = this._leapAskGroup.Name;
               PersistGroups(_leapAskGroup);
            }
        }

        /// <summary>
        /// Reports a clash when another group node in the tree has the same name, ignoring case.
        /// Comparing Ids stops a group that is edited without a rename from matching its own node.
        /// </summary>
        private bool IsGroupAlreadyExists(LeapAskGroup grp)
        {
            string groupName = grp.Name.ToLower();
            // For example, an existing group "Parties" and a new group named "parties" count as
            // duplicates. Renaming the same Id to "parties" does not.
            return Tree.Any(a => a.TypeName == GROUP_TYPE && a.Name.ToLower() == groupName && a.Id != grp.Id) == true;
        }

        /// <summary>
        /// For an add, it builds a top-level group node around the saved group and places it in the
        /// tree. For an edit, only the node's displayed name needs updating, because the node
        /// already holds the same group object.
        /// </summary>
        private void UpdateTree(LeapAskGroup grp)
        {
            if (Action == "add")
            {
                this.CurrentItem = new Common.QuestionsList.LeapAskModel()
                                   {
                                       Name = grp.Name,
                                       Id = grp.Id,
                                       TypeName = GROUP_TYPE,
                                       GroupId = null,
                                       Parent = null,
                                       SourceLeapAskGroup = grp,
                                       GroupedAsks = null
                                   };

                // Collection.Insert needs Index to lie between 0 and Tree.Count. Values beyond
                // that range throw and are caught by the save handler.
                if (Index == -1)
                {
                    this.Tree.Add(this.CurrentItem);
                }
                else
                {
                    this.Tree.Insert(Index, this.CurrentItem);
                }
            }
            else
            {
                CurrentItem.Name = grp.Name;
            }
        }

        /// <summary>
        /// Removes the group from the stored list and from the tree, then saves the remaining
        /// groups with indexes recomputed for the shortened tree.
        /// </summary>
        private void UndoAddGroupAction(LeapAskGroup currentGroup)
        {
            List<LeapAskGroup> allAskGroups = _leapAskService.GetLeapAskGroups();
            LeapAskGroup exisiting = allAskGroups.FirstOrDefault(a => a.Id == currentGroup.Id);

            if (exisiting != null)
            {
                allAskGroups.Remove(exisiting);
            }

            // The node is removed before reindexing, so the groups after it move down one
            // position.
            Tree.Remove(CurrentItem);

            //update the order of the tree
            for (int i = 0; i < Tree.Count; i++)
            {
                // Indexes count every node, not only groups. For example, a tree of [group A, ask,
                // group B] gives A index 0 and B index 2. Group nodes need a non-null
                // SourceLeapAskGroup here.
                LeapAskModel node = Tree[i];

                if (node.TypeName == GROUP_TYPE)
                {
                    LeapAskGroup existing = allAskGroups.FirstOrDefault(a => a.Id == node.SourceLeapAskGroup.Id);

                    if (existing != null)
                    {
                        existing.Index = i;
                    }
                }
            }

            this._leapAskService.SaveGroups(allAskGroups);
        }

        /// <summary>
        /// Rewrites the whole stored group list. The current group replaces any stored group with
        /// the same Id, or is appended if there is none. Every stored group that appears in the
        /// tree then gets its tree position as Index, and the list is saved in one call.
        /// </summary>
        private void PersistGroups(LeapAskGroup currentGroup)
        {
            List<LeapAskGroup> allAskGroups = _leapAskService.GetLeapAskGroups();
            LeapAskGroup exisiting = allAskGroups.FirstOrDefault(a => a.Id == currentGroup.Id);

            if (exisiting != null)
            {
                // Removing by Id first keeps a single entry per group when an edit is saved again.
                allAskGroups.Remove(exisiting);
            }

            allAskGroups.Add(currentGroup);

            //update the order of the tree
            for (int i = 0; i < Tree.Count; i++)
            {
                // Stored groups that are not in the tree keep their previous Index.
                LeapAskModel node = Tree[i];

                if (node.TypeName == GROUP_TYPE)
                {
                    LeapAskGroup existing = allAskGroups.FirstOrDefault(a => a.Id == node.SourceLeapAskGroup.Id);

                    if (existing != null)
                    {
                        existing.Index = i;
                    }
                }
            }

            this._leapAskService.SaveGroups(allAskGroups);
        }

        private void ExecuteCancelCommand(Window window)
        {
            CloseWindow(window, false);
        }

        /// <summary>
        /// Opens the parameter dialog in add mode with no parameter. All existing parameter names
        /// are passed as the other names, and the new parameter arrives through ParameterAdded.
        /// </summary>
        private void ExecuteAddTextParameterCommand()
        {
            var inputParameterInput = new InputParameterInput()
            {
                MappingInputContract = CreateMappingInputContract(null),
                Mode = "LeapAskPromptParameter",
                Action = "add",
                Parameter = null,
                WindowTitle = LocalisationUtils.GetResource("addEditGroupWindow_OpenMappingWindowTextParameter_Title"),
                OtherParameterNames = PromptParameters.Select(a => a.ParameterName).ToList(),
                EventAggregator = _eventAggregator
            };
            // The dialog is given the event aggregator. ParameterAdded handles its result, not a
            // return value.
            _iuiApplicationFacadeService.ShowInputParametersDialog(inputParameterInput);
        }

        /// <summary>
        /// Sets up the default-answer mapping dialog for the selected answer type and keeps the
        /// chosen mapping only if the dialog returns a result that was not cancelled.
        /// </summary>
        private void ExecuteOpenMappingCommand()
        {
            _defaultAnswerMappingInput.CurrentDocument = _context.CurrentDocument;
            // Boolean answers may bind only to JsPath or Function sources of Boolean type. List
            // answers may bind only to Function sources returning Array. Any other type allows
            // every source and data type.
            if (SelectedDefaultAnswerChoice == AnswerEditorType.Boolean)
            {
                _defaultAnswerMappingInput.AllowedBindingSources = new List<BindingSource> { BindingSource.LEAPJsPath, BindingSource.LEAPFunction };
                _defaultAnswerMappingInput.RestrictDataType = true;
                _defaultAnswerMappingInput.AllowedDataType = DataType.Boolean;
                _defaultAnswerMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditGroupWindow_OpenMappingWindowBoolean_Title");
            }
            else if (SelectedDefaultAnswerChoice == AnswerEditorType.List)
            {
                _defaultAnswerMappingInput.AllowedBindingSources = new List<BindingSource> { BindingSource.LEAPFunction };
                _defaultAnswerMappingInput.RestrictDataType = true;
                _defaultAnswerMappingInput.AllowedDataType = DataType.Array;
                _defaultAnswerMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditGroupWindow_OpenMappingWindowList_Title");
            }
            else
            {
                _defaultAnswerMappingInput.AllowedBindingSources = BindingSourceUtil.GetAllBindingSources();
                _defaultAnswerMappingInput.RestrictDataType = false;
                _defaultAnswerMappingInput.AllowedDataType = null;
                _defaultAnswerMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditGroupWindow_OpenMappingWindow_Title");
            }

            // The current selection is passed in, so the dialog opens on it.
            _defaultAnswerMappingInput.SelectedLeapValue = SelectedDefaultAnswerMapping;
            MappingOutput mappingOutput = _iuiApplicationFacadeService.ShowMappingDialog(_defaultAnswerMappingInput);

            // A null output gives null == false, which is false, so a missing result is treated
            // like a cancel.
            if (mappingOutput?.IsCancelled == false)
            {
                SelectedDefaultAnswerMapping = mappingOutput.SelectedMapping;
            }
        }

        /// <summary>
        /// Sets up the shared mapping input for a condition with no restrictions. It resets each
        /// setting the default-answer command may have changed, because both fields hold the same
        /// instance.
        /// </summary>
        private void ExecuteOpenConditionalMappingCommand()
        {
            _conditionMappingInput.CurrentDocument = _context.CurrentDocument;
            _conditionMappingInput.RestrictDataType = false;
            _conditionMappingInput.AllowedDataType = null;
            _conditionMappingInput.SelectedLeapValue = SelectedConditionMapping;
            _conditionMappingInput.WindowTitle = LocalisationUtils.GetResource("addEditGroupWindow_ConditionalMappingWindow_Title");
            _conditionMappingInput.AllowedBindingSources = BindingSourceUtil.GetAllBindingSources();

            MappingOutput mappingOutput = _iuiApplicationFacadeService.ShowMappingDialog(_conditionMappingInput);

            if (mappingOutput?.IsCancelled == false)
            {
                SelectedConditionMapping = mappingOutput.SelectedMapping;

                // Choosing NoMapping turns the condition off, so the old test value is cleared
                // instead of being kept with no mapping.
                if (SelectedConditionMapping.MappingType == MappingType.NoMapping)
                {
                  ConditionTestValue = string.Empty;
                }
            }
        }

        /// <summary>
        /// Builds the mapping settings used by the prompt-parameter dialog. It allows every binding
        /// source except None and passes the given mapping, or null for a new parameter, as the
        /// current value.
        /// </summary>
        private MappingInputContract CreateMappingInputContract(LeapValue selectedMapping)
        {
            return new MappingInputContract()
            {
                ContentDevelopmentEnabled = _context.ContentDevelopmentEnabled,
                CurrentDocument = _context.CurrentDocument,
                SelectedLeapValue = selectedMapping,
                AllowedBindingSources = BindingSourceUtil.GetAllBindingSourcesExceptNone()
            };
        }

        /// <summary>
        /// Removes every occurrence of the selected parameter's display name from the text, then
        /// removes its row. For example, deleting "X" from "Hello X there" leaves "Hello  there"
        /// with two spaces.
        /// </summary>
        private void ExecuteDeletePromptParameterCommand()
        {
            this.Text = _text.Replace(_selectedPromptParameter.ParameterNameDisplay, "");

            PromptParameters.Remove(_selectedPromptParameter);
        }
        private void ExecuteDeleteOptionItemCommand()
        {
            AnswerOptions.Remove(_selectedAnswerOption);
        }

        /// <summary>
        /// Opens the parameter dialog in edit mode on a converted copy of the selected row. The
        /// result arrives through ParameterUpdated, which applies it to the still-selected row.
        /// </summary>
        private void ExecuteEditPromptParameterCommand()
        {
            string initialParameterNameDisplay = SelectedPromptParameter.ParameterNameDisplay;
            LeapAskPromptParameter promptParameter = SelectedPromptParameter.ToLeapAskPromptParameter();
            // The parameter being edited is left out of the other names, so keeping its current
            // name does not clash with itself.
            var otherParameterNames = PromptParameters.Where(a => a.ParameterName != promptParameter.ParameterName).Select(a => a.ParameterName).ToList();

            var inputParameterInput = new InputParameterInput()
            {
                MappingInputContract = CreateMappingInputContract(promptParameter.MappingValue),
                Mode = "LeapAskPromptParameter",
                Action = "edit",
                Parameter = promptParameter,
                OtherParameterNames = otherParameterNames,
                WindowTitle = LocalisationUtils.GetResource("addEditGroupWindow_OpenMappingWindowTextParameter_Title"),
                EventAggregator = _eventAggregator
            };
            _iuiApplicationFacadeService.ShowInputParametersDialog(inputParameterInput);
        }

        /// <summary>
        /// Name and text are required. Null or empty values throw a ValidationException, which the
        /// save handler shows as an expected error. Whitespace-only values pass.
        /// </summary>
        public void ValidateInput()
        {
            if (String.IsNullOrEmpty(_name))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_NameRequired_Error"));
            }

            if (String.IsNullOrEmpty(_text))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_TextRequired_Error"));
            }
        }

        /// <summary>
        /// Copies the edited values onto _leapAskGroup. Index and Id are handled last, because both
        /// depend on whether the group already has an Id.
        /// </summary>
        private void CreateAskGroup()
        {
            ValidateInput();
            this._leapAskGroup.Name = _name;
            this._leapAskGroup.Text = _text;
            this._leapAskGroup.TextWithParameters = _text;
            // Reads the Id before it is assigned below. An empty Id marks a new group, which takes
            // NextItemIndex, while an existing group keeps its Index.
            this._leapAskGroup.Index = string.IsNullOrWhiteSpace(this._leapAskGroup.Id) ? NextItemIndex : this._leapAskGroup.Index;

            // With no parameters, the group gets an empty list instead of null, so it is stored
            // with an empty parameter list.
            if (_promptParameters != null && _promptParameters.Count > 0)
            {
                this._leapAskGroup.PromptParameters = null;
                this._leapAskGroup.PromptParameters = PromptParameters.Select(a => a.ToLeapAskPromptParameter()).ToList();
            }
            else
            {
                this._leapAskGroup.PromptParameters = new List<LeapAskPromptParameter>();
            }

            _leapAskGroup.Condition = SelectedConditionMapping;
            // Encodes the condition only when there is a real mapping. A null Condition also
            // passes, because a lifted comparison of null with NoMapping gives true. With
            // NoMapping, the group's earlier test value and display mode stay unchanged.
            if (_leapAskGroup.Condition?.MappingType != MappingType.NoMapping)
            {
              // Encodes the choice the way LoadLeapAskGroup decodes it. IsEmpty becomes
              // "[NOTEMPTY]", IsNotEmpty becomes "", and IsNotEqualTo uses the typed value.
              _leapAskGroup.ConditionTestValue = SelectedConditionType == ConditionType.IsEmpty ? "[NOTEMPTY]" : (SelectedConditionType == ConditionType.IsNotEmpty ? "" : _conditionTestValue);
              _leapAskGroup.ConditionUnmetDisplay = SelectedDisplayModeIfConditionMet;
            }

            // Every saved group gets DisplayType Visible. The condition settings above control the
            // other display outcomes.
            this._leapAskGroup.DisplayType = AskDisplayMode.Visible;
            // A blank ID means a new group, which gets a new Guid string. IsGroupAlreadyExists and
            // PersistGroups match groups by this value.
            this._leapAskGroup.Id = string.IsNullOrWhiteSpace(this.ID) ? Guid.NewGuid().ToString() : this.ID;
        }

        /// <summary>
        /// Maps "string", "number", "boolean" and "array" to data types. Any other text, including
        /// null, falls back to String.
        /// </summary>
        private DataType GetLeapDataType(string selectedDataType)
        {
            DataType dataType = DataType.String;
            switch (selectedDataType)
            {
                case "string": dataType = DataType.String; break;
                case "number": dataType = DataType.Number; break;
                case "boolean": dataType = DataType.Boolean; break;
                case "array": dataType = DataType.Array; break;
            }

            return dataType;
        }

        /// <summary>
        /// Forwards the changed field keys to the custom XML service for the given document. Saving
        /// passes a single "LEAPAskGroup/" key built from the group Id.
        /// </summary>
        public void MergeDocumentContentControls(ITalveRexumentInfo documentInfo, List<string> changedFields = null)
        {
            this._customXmlService.UpdateFields(documentInfo, changedFields);
        }

        private void CloseWindow(Window window, bool result)
        {
            // In WPF, setting DialogResult on a window opened with ShowDialog closes it and
            // returns this value to the caller. Here true means saved and false means cancelled.
            window.DialogResult = result;
            window.Close();
        }
    }
}
