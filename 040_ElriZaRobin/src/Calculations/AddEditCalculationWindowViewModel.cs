/*
 * Holds the state and logic of a dialog that adds or edits one calculation (a LeapFunction) stored
 * in the Word document. It works in two modes: in advanced mode the user writes script code in an
 * editor, and in basic mode the code is generated from a condition-builder or if-then data
 * context. InitData must run first. It subscribes to aggregator events, resolves the script runner
 * and the function services over the document's data store, copies the selected function into
 * editable properties, and picks the mode, the return-type list and the basic-mode data context.
 * Parameter edits come back as aggregator events, rebuild ParameterList and are pushed to the
 * editor as declaration text through the events below. Both save paths produce code passed through
 * Base64Encode, hand it to Save for validation and persistence, refresh the tree item and then
 * call CloseAction.
 */
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.JS.Contracts.Models;
using ElriZa.Robin.Calculations.AddEdit;
using ElriZa.Robin.Common.ConditionalBuilder;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.FunctionsList;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.Facade;
using ElriZa.Robin.InputParameter;
using ElriZa.Robin.Questions;
using ElriZa.Robin.Utility;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI; 
using ElriZa.Services.Extensions;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ElriZa.Templates;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using Timer = System.Timers.Timer;
using Task = System.Threading.Tasks.Task;
using DataType = ElriZa.Content.Contracts.Models.DataType;
using LeapDataType = ElriZa.Content.Contracts.Models.DataType;
using System.Windows.Input;
using ElriZa.Utilities.Extensions;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using MediatR;
using ValbeLio.Api.Model;
using Environment = System.Environment;

namespace ElriZa.Robin.Calculations
{
    public partial class AddEditCalculationWindowViewModel : BindableBase
    {
        /// <summary>
        /// Set to false only by InitData, and only when the dialog opens in advanced mode.
        /// </summary>
        public bool IsBasicModeEnabled { get; private set; }
        
        private readonly ILogger _logger;
        /// <summary>
        /// Records the mode the function had when InitData ran, before any switch between modes.
        /// </summary>
        private LeapFunctionModes _selectedModeOnOpen;
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private readonly string _applicationName;
        /// <summary>
        /// Used as the title of the delete-parameter confirmation box, while _applicationName is
        /// passed to the error dialogs of both save handlers.
        /// </summary>
        private readonly string _ApplicationName;
        private ILeapFunctionService _leapFunctionService;
        private readonly IRenraRiaService _renraRiaService;
        private IDocumentCalculationSessionService _documentCalculationSessionService;
        /// <summary>
        /// Snapshot of every function read from the document in InitData. It feeds the
        /// duplicate-name checks and the documentCalculations declaration text.
        /// </summary>
        private IList<LeapFunction> _leapFunctionList;
        /// <summary>
        /// Field ids gathered during Save and passed to UpdateFields. Save replaces the list at its
        /// start, and RenameFunctionReferences replaces it with the renaming service's result.
        /// </summary>
        private List<string> _changedFields;
        private IParameterRenamingService _parameterRenamingService;
        private readonly ITokenService _tokenService;
        /// <summary>
        /// An 800 ms timer created by InitResizer. ParentSizeChanged starts it and ResizeFinished
        /// stops it.
        /// </summary>
        private Timer _ResizeTimer;
        /// <summary>
        /// Runs test and validation code. InitData picks the implementation from the document's
        /// UseRenraRiaServices flag.
        /// </summary>
        private IValueProvider _ScriptRunner;

        /// <summary>
        /// The dialog input: the tree item being edited, the action string ("add" or otherwise),
        /// the insert index and the tree itself. InitData stores it, and Save and UpdateTree read
        /// it.
        /// </summary>
        private AddEditCalculationWindowInput _input { get; set; }

        /// <summary>
        /// The context string is a set of "declare var" lines built by BuildContextFromParameters.
        /// Each of these events starts with an empty delegate, so raising one never meets a null
        /// invocation list.
        /// </summary>
        public delegate void EditorParametersChangedEventHandler(string context);
        public event EditorParametersChangedEventHandler OnEditorParametersChanged = delegate { };

        /// <summary>
        /// Raised from ParameterUpdated with the old and new names when a parameter's name changes.
        /// </summary>
        public delegate void EditorParametersRenamedEventHandler(string oldName, string newName);
        public event EditorParametersRenamedEventHandler OnEditorParametersRenamed = delegate { };

        /// <summary>
        /// Carries the documentCalculations interface text built by
        /// BuildContextFromDocumentCalculations.
        /// </summary>
        public delegate void EditorFunctionsChangedEventHandler(string context);
        public event EditorFunctionsChangedEventHandler OnEditorFunctionsChanged = delegate { };

        public delegate void OpenDevToolsEventHandler();
        public event OpenDevToolsEventHandler OnOpenDevTools = delegate { };

        private IEventAggregator _eventAggregator;
        /// <summary>
        /// Name of the function as it was when InitData ran. Save compares it with the saved name
        /// to decide whether content control titles and references must be renamed, and then resets
        /// it.
        /// </summary>
        private string _originalName;
        private IContext _context;
        /// <summary>
        /// Latest value received through ShowHiddenSettingUpdatedEvent. It is passed as ShowHidden
        /// into every mapping input contract.
        /// </summary>
        private bool _ShowHidden;
        /// <summary>
        /// When false, functions stored in Basic mode open in advanced mode, and
        /// AdvancedModeSwitchVisibility collapses the switch.
        /// </summary>
        private readonly bool _basicModeCalcEnabled;

        // Return type constants.
        public enum ReturnType
        {
            /// <summary>
            /// Each member's integer equals the matching LeapDataType value, so a cast between the
            /// two keeps its meaning. The lowercase member names match the strings held in
            /// SelectedReturnType, and Description supplies each member's display text.
            /// </summary>
            [Description("Text")]
            @string = (int)LeapDataType.String,
            [Description("Number")]
            number = (int)LeapDataType.Number,
            [Description("True or False")]
            boolean = (int)LeapDataType.Boolean,
            [Description("Array")]
            array = (int)LeapDataType.Array,
            [Description("Image")]
            image = (int)LeapDataType.Image,
        }
        /// <summary>
        /// Raised by the SelectedReturnType setter before the new value is stored, carrying the old
        /// and new types.
        /// </summary>
        public delegate void ReturnTypeChangedEventHandler(DataType oldValue, DataType newValue);
        public event ReturnTypeChangedEventHandler OnReturnTypeChanged = delegate { };
        /// <summary>
        /// Carries the code generated from the basic-mode state when SwitchToAdvancedMode succeeds.
        /// </summary>
        public delegate void SwitchToAdvancedModeEventHandler(string code);
        public event SwitchToAdvancedModeEventHandler OnSwitchToAdvancedMode = delegate { };

        /// <summary>
        /// Set during a save. In basic mode it is true when the encoded code differs from the
        /// stored code; in advanced mode it is true when the code or the parameters changed.
        /// </summary>
        public bool IsModified { get; private set; }
        /// <summary>
        /// Set by parameter add, update and delete and by TestValueChanged. Only the advanced save
        /// reads it.
        /// </summary>
        private bool _IsParametersModified { get; set; }

        /// <summary>
        /// Set only by parameter add, update and delete. Each save ORs it into
        /// ChangesRequireRecalculation.
        /// </summary>
        private bool _RequireCalculation { get; set; }
        public bool ChangesRequireRecalculation { get; private set; }

        /// <summary>
        /// Keeps InitEvents from subscribing twice: InitData and SwitchToAdvancedMode both call it.
        /// </summary>
        private bool _EventsInitialized;


        // Conditional Builder Data Contexts.
        private ConditionBuilderUserControlViewModel _ConditionBuilderDataContext;
        /// <summary>
        /// The data context for a boolean return type in basic mode. Its Expressions become a
        /// single if-then statement in GetBasicModeIfThenStatements.
        /// </summary>
        public ConditionBuilderUserControlViewModel ConditionBuilderDataContext
        {
            get => _ConditionBuilderDataContext;
            set => SetProperty(ref _ConditionBuilderDataContext, value);
        }

        private IfThenListUserControlViewModel _IfThenStatementsDataContext;
        /// <summary>
        /// The data context for non-boolean return types in basic mode. It supplies both the
        /// if-then statements and FalseValue.
        /// </summary>
        public IfThenListUserControlViewModel IfThenStatementsDataContext
        {
            get => _IfThenStatementsDataContext;
            set => SetProperty(ref _IfThenStatementsDataContext, value);
        }


        // Menu controls.
        public Visibility AdvancedModeSwitchVisibility => _basicModeCalcEnabled ? Visibility.Visible : Visibility.Collapsed;
        private bool _SnippetMenuIsOpen;
        /// <summary>
        /// Bound open state of the snippet menu. Nothing else in this class reads or writes it.
        /// </summary>
        public bool SnippetMenuIsOpen
        {
            get => _SnippetMenuIsOpen;
            set => SetProperty(ref _SnippetMenuIsOpen, value);
        }


        // Test Result controls.
        private bool _EditorLoading;
        /// <summary>
        /// Bound flag for the editor's loading indicator. This class never sets it.
        /// </summary>
        public bool EditorLoading
        {
            get => _EditorLoading;
            set => SetProperty(ref _EditorLoading, value);
        }
        private string _TestResult;
        /// <summary>
        /// Result text of the last RunCode call, for example function calc(5, "x") = "ok".
        /// </summary>
        public string TestResult
        {
            get { return _TestResult; }
            set
            {
                // The value must not be null, because its Length is read on the next line.
                SetProperty(ref _TestResult, value);
                // ShowResult's backing field is written directly here, so the property name is
                // passed to raise its change notification. A non-empty result shows the result
                // panel and an empty string hides it.
                SetProperty(ref _ShowResult, value.Length > 0, nameof(ShowResult));
            }
        }

        private LeapFunction _SelectedItem;
        public LeapFunction SelectedItem
        {
            get { return _SelectedItem; }
            // The function currently being edited, set once by InitData.
            set
            {
                SetProperty(ref _SelectedItem, value);
                // Assigning a function also swaps ParameterList to that function's Parameters, and
                // the ParameterList setter then updates the count and publishes the list. A null
                // function clears the list.
                ParameterList = value == null ? null : value.Parameters;
            }
        }

        private string _ParameterCount;
        public string ParameterCount
        {
            get { return _ParameterCount; }
            set { SetProperty(ref _ParameterCount, value); }
        }

        /// <summary>
        /// Builds the count label from the localised words. For 3 parameters it gives "3 " followed
        /// by MultipleParametersResource; for none or null it gives NoParametersResource. InitData
        /// loads the resources before it sets SelectedItem, so the labels exist by the first call.
        /// </summary>
        private void UpdateParameterCount()
        {
            if (_ParameterList == null || _ParameterList.Count == 0)
            {
                ParameterCount = NoParametersResource;
            }
            else if (_ParameterList.Count == 1)
            {
                ParameterCount = "1 " + SingleParameterResource;
            }
            else
            {
                ParameterCount = _ParameterList.Count + " " + MultipleParametersResource;
            }
        }

        /// <summary>
        /// Handles CalculationParameterAddedEvent. A null payload is ignored, and otherwise the new
        /// parameter is appended, the editor is refreshed and both modified flags are set.
        /// </summary>
        private void ParameterAdded(LeapFunctionParameter param)
        {
            if (param == null)
                return;

            // Concat produces a new list instance, so SetProperty sees a change, which recounts
            // and republishes. Adding to the existing list would not raise the notification.
            ParameterList = ParameterList.Concat(new[] { param }).ToList();
            UpdateParametersInEditor();
            UpdateRecentJsPathInfo(param);
            _IsParametersModified = true;
            _RequireCalculation = true;
        }

        /// <summary>
        /// Remembers the table id and file order of the last added or updated parameter's default
        /// value. A missing DefaultValue stores nulls through the null-conditional chain.
        /// </summary>
        private void UpdateRecentJsPathInfo(LeapFunctionParameter parameter)
        {
            _RecentDefaultJsPathTable = parameter?.DefaultValue?.TableId;
            _RecentDefaultJsPathTableFileOrder = parameter?.DefaultValue?.FileOrder;
        }

        /// <summary>
        /// Handles CalculationParameterUpdatedEvent. It replaces the entry whose Id matches the
        /// incoming parameter and keeps the others in order. A null payload is ignored.
        /// </summary>
        private void ParameterUpdated(LeapFunctionParameter param)
        {
            if (param == null)
                return;

            ParameterList = ParameterList.Select(p =>
            {
                if (p.Id == param.Id)
                {
                    // The rename is announced before the declarations are rebuilt. For example,
                    // renaming "amount" to "total" raises OnEditorParametersRenamed("amount",
                    // "total").
                    if (!p.Name.Equals(param.Name)) RenameParametersInEditor(p.Name, param.Name);
                    return param;
                }

                return p;
            }).ToList();
            UpdateParametersInEditor();
            UpdateRecentJsPathInfo(param);
            _IsParametersModified = true;
            _RequireCalculation = true;
        }
        /// <summary>
        /// Forwards a parameter rename to the editor listener.
        /// </summary>
        public void RenameParametersInEditor(string oldName, string newName)
        {
            OnEditorParametersRenamed?.Invoke(oldName, newName); 
        }

        /// <summary>
        /// Regenerates the whole declaration text from the current ParameterList and sends it to
        /// the editor listener. Callers invoke it after every parameter change.
        /// </summary>
        public void UpdateParametersInEditor()
        {
            string context = BuildContextFromParameters(ParameterList);

            OnEditorParametersChanged?.Invoke(context);
        }

        private List<LeapFunctionParameter> _ParameterList;
        /// <summary>
        /// Setting a list that SetProperty treats as unchanged does nothing. Callers that change
        /// the list therefore assign a new list instance.
        /// </summary>
        public List<LeapFunctionParameter> ParameterList
        {
            get => _ParameterList;
            set
            {
                if (SetProperty(ref _ParameterList, value))
                {
                    UpdateParameterCount();
                    // Other components subscribed to ParameterListChangedEvent receive the new
                    // list on each effective change.
                    _eventAggregator.GetEvent<ParameterListChangedEvent>().Publish(ParameterList);
                }
            }
        }

        /// <summary>
        /// Emits one line per parameter. Array parameters are declared as Array&lt;any&gt;, and
        /// every other type uses its enum description. For example, a Number parameter named rate
        /// gives "declare var rate: " followed by the Number description and ";".
        /// </summary>
        private string BuildContextFromParameters(IList<LeapFunctionParameter> parameters)
        {
            StringBuilder contextBuilder = new StringBuilder();
            foreach (LeapFunctionParameter param in parameters)
            {
                string enumDescriptionType = param.DataType == DataType.Array ? "Array<any>" : param.DataType.GetDescription();
                contextBuilder.AppendLine("declare var " + param.Name + ": " + enumDescriptionType + ";");
            }
            return contextBuilder.ToString();
        }

        /// <summary>
        /// Declares the document's other functions to the editor from the snapshot taken in
        /// InitData.
        /// </summary>
        public void UpdateDocumentCalculationsInEditor()
        {
            string context = BuildContextFromDocumentCalculations(_leapFunctionList);

            OnEditorFunctionsChanged?.Invoke(context);
        }

        /// <summary>
        /// Wraps each function's signature in an interface and then declares a documentCalculations
        /// variable of that interface. A function tax with one Number parameter amount returning
        /// Number gives a line "  tax(amount: …): …;", with each type written as its description.
        /// </summary>
        private string BuildContextFromDocumentCalculations(IList<LeapFunction> functions)
        {
            StringBuilder contextBuilder = new StringBuilder();
            contextBuilder.AppendLine("interface DocumentCalculations {");

            foreach (LeapFunction otherLeapFunction in functions)
            {
                // When the edited function has no Id yet (a new function), every function is
                // listed. Otherwise the entry with the same Id is left out.
                if (string.IsNullOrWhiteSpace(SelectedItem.Id) || !string.Equals(SelectedItem.Id, otherLeapFunction.Id))
                {
                    List<string> paramStrings = new List<string>();
                    foreach (LeapFunctionParameter param in otherLeapFunction.Parameters)
                    {
                        string enumDescriptionType = param.DataType == DataType.Array ? "Array<any>" : param.DataType.GetDescription();
                        paramStrings.Add(param.Name + ": " + enumDescriptionType);
                    }
                    // Return types follow the same rule as the parameters: Array becomes
                    // Array<any>, and any other type uses its description.
                    string returnTypeDescription = otherLeapFunction.ReturnDataType == DataType.Array ? "Array<any>" : otherLeapFunction.ReturnDataType.GetDescription();
                    string paramList = string.Join(", ", paramStrings);

                    contextBuilder.AppendLine("  " + otherLeapFunction.Name + "(" + paramList + "): " + returnTypeDescription + ";");
                }
            }

            contextBuilder.AppendLine("}");
            contextBuilder.AppendLine("declare var documentCalculations: DocumentCalculations;");

            return contextBuilder.ToString();
        }

        /// <summary>
        /// Written by UpdateRecentJsPathInfo. This class does not read it back.
        /// </summary>
        private string _RecentDefaultJsPathTable;
        private string _RecentDefaultJsPathTableFileOrder;

        /// <summary>
        /// Backing field shared by ShowResult and the TestResult setter.
        /// </summary>
        private bool _ShowResult;

        public bool ShowResult
        {
            get => _ShowResult;
            set => SetProperty(ref _ShowResult, value);
        }

        private bool _ShowResultError;

        /// <summary>
        /// Set by RunCode to true when the script run failed, and to false when it succeeded.
        /// </summary>
        public bool ShowResultError
        {
            get => _ShowResultError;
            set => SetProperty(ref _ShowResultError, value);
        }

        #region Localisation Resources

        /// <summary>
        /// Each localised text property in this region is filled once by SetLocalisationResources
        /// during InitData.
        /// </summary>
        private string _titleResource;
        public string TitleResource
        {
            get => _titleResource;
            set => SetProperty(ref _titleResource, value);
        }

        private string _nameResource;
        public string NameResource
        {
            get => _nameResource;
            set => SetProperty(ref _nameResource, value);
        }

        private string _descriptionResource;
        public string DescriptionResource
        {
            get => _descriptionResource;
            set => SetProperty(ref _descriptionResource, value);
        }

        private string _typeResource;
        public string TypeResource
        {
            get => _typeResource;
            set => SetProperty(ref _typeResource, value);
        }

        /// <summary>
        /// Used by UpdateParameterCount, along with SingleParameterResource and
        /// MultipleParametersResource.
        /// </summary>
        private string _noParametersResource;
        public string NoParametersResource
        {
            get => _noParametersResource;
            set => SetProperty(ref _noParametersResource, value);
        }

        private string _headerResource;
        public string HeaderResource
        {
            get => _headerResource;
            set => SetProperty(ref _headerResource, value);
        }

        private string _runCodeButtonResource;
        public string RunCodeButtonResource
        {
            get => _runCodeButtonResource;
            set => SetProperty(ref _runCodeButtonResource, value);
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

        private string _singleParameterResource;
        public string SingleParameterResource
        {
            get => _singleParameterResource;
            set => SetProperty(ref _singleParameterResource, value);
        }

        private string _multipleParametersResource;
        public string MultipleParametersResource
        {
            get => _multipleParametersResource;
            set => SetProperty(ref _multipleParametersResource, value);
        }

        private string _testValueResource;
        public string TestValueResource
        {
            get => _testValueResource;
            set => SetProperty(ref _testValueResource, value);
        }

        private string _editorLoadingResource;
        public string EditorLoadingResource
        {
            get => _editorLoadingResource;
            set => SetProperty(ref _editorLoadingResource, value);
        }

        private string _editorResultResource;
        public string EditorResultResource
        {
            get => _editorResultResource;
            set => SetProperty(ref _editorResultResource, value);
        }

        private string _returnTypeResource;
        public string ReturnTypeResource
        {
            get => _returnTypeResource;
            set => SetProperty(ref _returnTypeResource, value);
        }

        private string _descriptionPlaceholderResource;
        public string DescriptionPlaceholderResource
        {
            get => _descriptionPlaceholderResource;
            set => SetProperty(ref _descriptionPlaceholderResource, value);
        }

        private string _basicModeButtonResource;
        public string BasicModeButtonResource
        {
            get => _basicModeButtonResource;
            set => SetProperty(ref _basicModeButtonResource, value);
        }

        private string _advancedModeButtonResource;
        public string AdvancedModeButtonResource
        {
            get => _advancedModeButtonResource;
            set => SetProperty(ref _advancedModeButtonResource, value);
        }

        #endregion Localisation Resources

        #region Commands

        /// <summary>
        /// The commands are created in InitCommands. Each one wraps one private handler below.
        /// </summary>
        public DelegateCommand<LeapFunctionParameter> DeleteParameterCommand { get; private set; }
        public DelegateCommand<LeapFunctionParameter> EditParameterCommand { get; private set; }
        public DelegateCommand NewParameterCommand { get; private set; }
        public DelegateCommand TestValueChangedCommand { get; private set; }
        public DelegateCommand<KeyEventArgs> KeyDownEventCommand { get; private set; }
        public DelegateCommand SwitchToAdvancedModeCommand { get; private set; }


        #endregion Commands
        /// <summary>
        /// Bound to HandleBasicModeSave. The advanced-mode save comes through
        /// HandleAdvancedModeSave, with the code supplied by the editor.
        /// </summary>
        public DelegateCommand SaveCommand { get; protected set; }

        private List<ReturnType> _returnTypes;
        /// <summary>
        /// Points at AdvancedModeReturnTypes or BasicModeReturnTypes. LoadReturnTypes swaps it
        /// whenever IsAdvancedMode changes.
        /// </summary>
        public List<ReturnType> ReturnTypes
        {
            get => _returnTypes;
            set => SetProperty(ref _returnTypes, value);
        }

        /// <summary>
        /// These readonly lists are what ReturnTypes points to. SelectedReturnTypeIndex is the
        /// position of the selected type in whichever list is active.
        /// </summary>
        private readonly List<ReturnType> AdvancedModeReturnTypes;
        private readonly List<ReturnType> BasicModeReturnTypes;

        private string _selectedReturnType;
        /// <summary>
        /// Holds a lowercase type name ("string", "number", "boolean", "array" or "image"). Unknown
        /// names map to string in ReturnTypeStringToReturnType.
        /// </summary>
        public string SelectedReturnType
        {
            get => _selectedReturnType;
            set
            {
                // A null from the view keeps the current selection. OnReturnTypeChanged still
                // fires, with the old and new types equal.
                if (value == null) { value = _selectedReturnType; }

                OnReturnTypeChanged?.Invoke(_selectedReturnType.ToLeapDataType(), value.ToLeapDataType());

                // Only a real change updates the basic-mode visibilities and rebuilds the
                // basic-mode data context. In advanced mode only the visibility call runs, and it
                // does nothing outside basic mode.
                if (SetProperty(ref _selectedReturnType, value))
                {
                    SetBasicModeComponentsVisibility();

                    if (!IsAdvancedMode)
                        CreateBasicModeDataContext();
                }
            }
        }

        private int _selectedReturnTypeIndex;
        /// <summary>
        /// The index follows SelectedReturnType rather than the value that was assigned.
        /// </summary>
        public int SelectedReturnTypeIndex
        {
            get => _selectedReturnTypeIndex;
            set
            {
                // After a change, the setter writes back the index of SelectedReturnType in the
                // active list. For example, assigning 3 while "number" sits at index 1 sets 3,
                // then sets 1, then tries 1 again; that last SetProperty reports no change and the
                // recursion stops. A type missing from the list gives -1.
                if (SetProperty(ref _selectedReturnTypeIndex, value))
                {
                    var selectedType = ReturnTypeStringToReturnType(SelectedReturnType);
                    SelectedReturnTypeIndex = IsAdvancedMode ? AdvancedModeReturnTypes.IndexOf(selectedType) : BasicModeReturnTypes.IndexOf(selectedType);
                }
            }
        }

        /// <summary>
        /// Does nothing in advanced mode. In basic mode, a boolean return type shows the condition
        /// builder and every other type shows the if-then list.
        /// </summary>
        private void SetBasicModeComponentsVisibility()
        {
            if (!IsAdvancedMode)
            {
                IfThenElseVisibility = SelectedReturnType != "boolean" ? Visibility.Visible : Visibility.Collapsed;
                ConditionBuilderVisibility = SelectedReturnType == "boolean" ? Visibility.Visible : Visibility.Collapsed;
            }
        }
        private Visibility _ifThenElseVisibility;
        public Visibility IfThenElseVisibility
        {
            get => _ifThenElseVisibility;
            set { SetProperty(ref _ifThenElseVisibility, value); }
        }

        private Visibility _ConditionBuilderVisibility;
        public Visibility ConditionBuilderVisibility
        {
            get => _ConditionBuilderVisibility;
            set { SetProperty(ref _ConditionBuilderVisibility, value); }
        }

        private string _name;
        public string Name
        {
            get { return _name; }
            set { SetProperty(ref _name, value); }
        }

        private string _description;
        public string Description
        {
            get { return _description; }
            set { SetProperty(ref _description, value); }
        }

        /// <summary>
        /// Supplied by the view and called at the end of each successful save. It has no null
        /// check, so it must be set before a save.
        /// </summary>
        public Action CloseAction { get; set; }

        /// <summary>
        /// Set to true only by a successful save.
        /// </summary>
        public bool? DialogResult { get; set; }

        public ImageSource BrandIconSource { get; set; }

        private List<JavaScriptSnippet> _snippetList;

        /// <summary>
        /// Each effective change refilters the list against SnippetSearchText.
        /// </summary>
        public List<JavaScriptSnippet> SnippetList
        {
            get => _snippetList;
            set
            {
                if (SetProperty(ref _snippetList, value))
                {
                    ApplySearchToSnippetList();
                }
            }
        }

        private string _snippetSearchText;

        /// <summary>
        /// Each effective change refilters SnippetList.
        /// </summary>
        public string SnippetSearchText
        {
            get => _snippetSearchText;
            set
            {
                if (SetProperty(ref _snippetSearchText, value))
                {
                    ApplySearchToSnippetList();
                }
            }
        }

        private List<JavaScriptSnippet> _filteredSnippetList;

        /// <summary>
        /// The result of ApplySearchToSnippetList: the snippets whose names contain the search
        /// text.
        /// </summary>
        public List<JavaScriptSnippet> FilteredSnippetList
        {
            get => _filteredSnippetList;
            set => SetProperty(ref _filteredSnippetList, value);
        }

        private string _advanceModeTooltip;
        /// <summary>
        /// Set in InitData to the advanced-mode tooltip text when the dialog opens in advanced
        /// mode, and to the basic-mode tooltip text otherwise.
        /// </summary>
        public string AdvanceModeTooltip
        {
            get => _advanceModeTooltip;
            set => SetProperty(ref _advanceModeTooltip, value);
        }

        /// <summary>
        /// Must be called before any other member is used, because it creates the services, the
        /// event subscriptions and the editable state. Being async void, it returns to its caller
        /// at the first await, which occurs only in the advanced-mode branch.
        /// </summary>
        public async void InitData(AddEditCalculationWindowInput addEditCalculationWindowInput)
        {
            // The context must be stored first, because InitEvents and the service resolution
            // below both read it.
            _context = addEditCalculationWindowInput.CurrentDocumentContext;

            InitEvents();

            // The resources are loaded before SelectedItem is assigned, so UpdateParameterCount
            // already has its labels when the parameter list arrives.
            SetLocalisationResources();
            _ScriptRunner = ServiceLocator.Resolve<ValueProviderFactory>().Resolve(_context.CurrentDocument.UseRenraRiaServices ? CommunicationServiceType.RenraRiaServices : CommunicationServiceType.ServicesCloud);

            // The function service and the ask service are built over the same document store. The
            // session and renaming services below share that function service.
            WordDocumentDataStore dataStore = new WordDocumentDataStore(_context.CurrentDocument.WordDocument);
            _leapFunctionService = CustomXmlServiceFactory.CreateLeapFunctionService(dataStore);
            ILeapAskService leapAskService = CustomXmlServiceFactory.CreateLeapAskService(dataStore);

            _documentCalculationSessionService = new DocumentCalculationSessionService(_context.CurrentDocument, _leapFunctionService);
            _parameterRenamingService = new ParameterRenamingService(_leapFunctionService, _documentCalculationSessionService, leapAskService);

            _leapFunctionList = _leapFunctionService.getFunctions();

            _input = addEditCalculationWindowInput;
            // Captured before any edit, so Save can later detect a rename.
            _originalName = _input.CurrentItem.SourceLeapFunction.Name;
            SelectedItem = _input.CurrentItem.SourceLeapFunction;
            Name = SelectedItem.Name;
            Description = SelectedItem.Description;

            // Determine advanced mode.
            _selectedModeOnOpen = SelectedItem.Mode;
            // Opens in advanced mode when the function is stored as Advanced, or when it is stored
            // as Basic but _basicModeCalcEnabled is false. Stored Basic with the flag true stays
            // in basic mode.
            IsAdvancedMode = SelectedItem.Mode is LeapFunctionModes.Advanced || (!_basicModeCalcEnabled && SelectedItem.Mode is LeapFunctionModes.Basic);

            // Called directly because the IsAdvancedMode setter only reloads the list when the
            // value changes. An unchanged false would otherwise leave ReturnTypes unset.
            LoadReturnTypes();
            // Maps the stored type to its lowercase name, with unknown types falling back to
            // "string". In basic mode a change here already builds a data context, and the basic
            // branch below rebuilds it.
            SelectedReturnType = LeapDataTypeToString(SelectedItem.ReturnDataType);
            var selectedType = ReturnTypeStringToReturnType(SelectedReturnType);
            // Computed directly, because the index setter only recomputes when the assigned value
            // differs from the current one.
            SelectedReturnTypeIndex = IsAdvancedMode ? AdvancedModeReturnTypes.IndexOf(selectedType) : BasicModeReturnTypes.IndexOf(selectedType);

            if (IsAdvancedMode)
            {
                IsBasicModeEnabled = false;
                AdvanceModeTooltip = LocalisationUtils.GetResource("addEditCalculationWindow_AdvancedModeNotSupported_Tooltip");

                // Control returns to the caller here. The snippet list, sorted by name, is filled
                // once GetAll completes.
                var snippetList = await _renraRiaService.GetAll(_context.CurrentDocument.Token);
                SnippetList = snippetList.OrderBy(s => s.Name).ToList();
            }
            else
            {
                AdvanceModeTooltip = LocalisationUtils.GetResource("addEditCalculationWindow_AdvancedMode_Tooltip");

                // Basic mode sets the visibilities and builds the data context that matches the
                // selected return type.
                SetBasicModeComponentsVisibility();
                CreateBasicModeDataContext();
            }
        }

        /// <summary>
        /// Subscribes the parameter added, parameter updated and show-hidden handlers on the
        /// document's aggregator, once per instance.
        /// </summary>
        private void InitEvents()
        {
            if (!_EventsInitialized)
            {
                _eventAggregator = _context.EventAggregator;
                _eventAggregator.GetEvent<CalculationParameterAddedEvent>().Subscribe(ParameterAdded);
                _eventAggregator.GetEvent<CalculationParameterUpdatedEvent>().Subscribe(ParameterUpdated);
                _eventAggregator.GetEvent<ShowHiddenSettingUpdatedEvent>().Subscribe(ShowHiddenSettingUpdated);
                _EventsInitialized = true;
            }
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("addEditCalculationWindow_Title");
            NameResource = LocalisationUtils.GetResource("addEditCalculationWindow_Name_Label");
            DescriptionResource = LocalisationUtils.GetResource("addEditCalculationWindow_Description_Label");
            TypeResource = LocalisationUtils.GetResource("addEditCalculationWindow_Type_Label");
            NoParametersResource = LocalisationUtils.GetResource("addEditCalculationWindow_NoParameters_Label");
            HeaderResource = LocalisationUtils.GetResource("addEditCalculationWindow_Header_Label");
            RunCodeButtonResource = LocalisationUtils.GetResource("addEditCalculationWindow_RunCodeButton_Label");
            SaveButtonResource = LocalisationUtils.GetResource("addEditCalculationWindow_SaveButton_Label");
            CancelButtonResource = LocalisationUtils.GetResource("addEditCalculationWindow_CancelButton_Label");
            SingleParameterResource = LocalisationUtils.GetResource("addEditCalculationWindow_SingleParameter_Label");
            MultipleParametersResource = LocalisationUtils.GetResource("addEditCalculationWindow_MultipleParameters_Label");
            TestValueResource = LocalisationUtils.GetResource("addEditCalculationWindow_TestValue_Label");
            EditorLoadingResource = LocalisationUtils.GetResource("addEditCalculationWindow_EditorLoading_Label");
            EditorResultResource = LocalisationUtils.GetResource("addEditCalculationWindow_EditorResult_Label");
            ReturnTypeResource = LocalisationUtils.GetResource("addEditCalculationWindow_ReturnType_Label");
            DescriptionPlaceholderResource = LocalisationUtils.GetResource("addEditCalculationWindow_DescriptionPlaceholder_Label");
            BasicModeButtonResource = LocalisationUtils.GetResource("addEditCalculationWindow_BasicModeButton_Label");
            AdvancedModeButtonResource = LocalisationUtils.GetResource("addEditCalculationWindow_AdvancedModeButton_Label");
        }

        /// <summary>
        /// System.Timers.Timer keeps firing every interval by default. The Elapsed handler stops
        /// the timer, so each Start produces one elapse 800 ms later, raised on a thread-pool
        /// thread.
        /// </summary>
        private void InitResizer()
        {
            _ResizeTimer = new Timer();
            _ResizeTimer.Interval = 800; // In milliseconds
            _ResizeTimer.Elapsed += (sender, e) =>
            {
                ResizeFinished();
            };
        }

        /// <summary>
        /// Requires InitResizer to have run, because it starts the timer without a null check.
        /// </summary>
        public void ParentSizeChanged(object sender, SizeChangedEventArgs e)
        {
            _ResizeTimer.Start();
        }

        private void ResizeFinished()
        {
            _ResizeTimer.Stop();
        }

        /// <summary>
        /// Builds the context from the current document and SelectedItem. If the function has no
        /// if-then statements, a default one is written back into SelectedItem. Only the first
        /// statement's expressions are handed to the condition builder.
        /// </summary>
        private ConditionBuilderUserControlViewModel CreateConditionBuilderDataContext()
        {
            ConditionBuilderContext context = new ConditionBuilderContext();
            context.CurrentDocument = _context.CurrentDocument;
            context.CurrentCalculation = SelectedItem;

            if (SelectedItem.IfThenStatements == null || SelectedItem.IfThenStatements?.Count == 0)
            {
                SelectedItem.IfThenStatements = new List<IfThenStatement> { ConditionBuilderHelper.CreateDefaultIfThenStatement() };
            }
            var expressions = SelectedItem.IfThenStatements.FirstOrDefault()?.Expressions;
            return new ConditionBuilderUserControlViewModel(context, expressions, _iuiApplicationFacadeService, _eventAggregator);
        }

        /// <summary>
        /// Unlike the condition builder path, this one never writes back into SelectedItem. It
        /// passes new IfThenStatement instances built from the stored ones, or one default
        /// statement when there are none, along with the stored FalseValue.
        /// </summary>
        private IfThenListUserControlViewModel CreateIfThenStatementsDataContext()
        {
            ConditionBuilderContext context = new ConditionBuilderContext();
            context.CurrentDocument = _context.CurrentDocument;
            context.CurrentCalculation = SelectedItem;


            List<IfThenStatement> ifThenStatements = (SelectedItem.IfThenStatements == null || SelectedItem.IfThenStatements?.Count == 0) ? 
                                                        new List<IfThenStatement> { ConditionBuilderHelper.CreateDefaultIfThenStatement() } : 
                                                        SelectedItem.IfThenStatements.ConvertAll((ifThen) => new IfThenStatement(ifThen));

            return new IfThenListUserControlViewModel(context, ifThenStatements, SelectedItem.FalseValue, _iuiApplicationFacadeService, _eventAggregator);
        }

        /// <summary>
        /// Returns true only when every step succeeds. Any exception is logged and shown, and the
        /// method returns false with the mode unchanged, because IsAdvancedMode is set last.
        /// </summary>
        public async Task<bool> SwitchToAdvancedMode()
        {
            var result = false;
            try
            {
                var basicModeParameterIds = GetBasicModeParameterIds();
                // Keeps only the parameters that the active basic-mode control refers to. With
                // parameters a, b and c where only b is referenced, the list becomes [b].
                ParameterList = ParameterList.Where(p => basicModeParameterIds.Contains(p.Id)).ToList();

                var falseValue = string.Empty;
                // falseValue is filled only for non-boolean return types.
                var ifThenStatements = GetBasicModeIfThenStatements(ref falseValue);
                var returnType = SelectedReturnType.ToLeapDataType();

                string newCode;
                // Empty basic-mode expressions give the default code for the return type.
                // Otherwise the expressions are validated, and a failure throws into the catch
                // below, before code is generated and encoded.
                if (ConditionBuilderHelper.IsExpressionsEmpty(ifThenStatements, ParameterList))
                {
                    newCode = DefaultCodeUtil.CreateDefaultCode(returnType);
                }
                else
                {
                    ConditionBuilderHelper.ValidateExpressions(ifThenStatements);
                    newCode = SelectedItem.GenerateBasicModeCode(ifThenStatements, returnType, falseValue, ParameterList).Base64Encode();
                }

                // The editor receives the new code first, then the parameter declarations for the
                // trimmed list.
                OnSwitchToAdvancedMode?.Invoke(newCode);
                UpdateParametersInEditor();
                // InitEvents does nothing if it already ran, and InitData always runs it.
                InitEvents();

                // Snippets are fetched only if InitData did not already load them.
                if (SnippetList == null)
                {
                    var snippetList = await _renraRiaService.GetAll(_context.CurrentDocument.Token);
                    SnippetList = snippetList.OrderBy(s => s.Name).ToList();
                }

                IsAdvancedMode = true;
                result = true;
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }

            return result;
        }

        /// <summary>
        /// For a boolean return type, the condition builder's expressions become one if-then
        /// statement and falseValue is left as passed. Otherwise it returns the if-then list's
        /// source statements and sets falseValue from that list. The data context for the current
        /// type must exist.
        /// </summary>
        private List<IfThenStatement> GetBasicModeIfThenStatements(ref string falseValue)
        {
            var returnType = SelectedReturnType.ToLeapDataType();
            if (returnType == LeapDataType.Boolean)
            {
                var expressions = ConditionBuilderDataContext.Expressions.Select(a => a.SourceExpression).ToList();

                var trueStatement = new IfThenStatement {Expressions = expressions};

                return new List<IfThenStatement>{trueStatement};
            }

            falseValue = IfThenStatementsDataContext.FalseValue;
            return IfThenStatementsDataContext.IfThenStatements.Select(a => a.SourceIfThenStatement).ToList();
        }

        /// <summary>
        /// Asks for confirmation first. Any answer other than OK returns false and changes nothing.
        /// </summary>
        public bool SwitchToBasicMode(string code)
        {
            var result = false;
            try
            {
                var switchMessageResult = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = "Quillbright",
                    Message = LocalisationUtils.GetResource("customMessageBox_SwitchingToBasic_Message"),
                    Button = CustomMessageBoxButton.OKCancel
                });

                if (switchMessageResult?.Result == CustomMessageBoxResult.OK)
                {
                    // && binds tighter than ||, so this branch runs when a condition builder
                    // exists with a boolean type, or when an if-then list exists with a string
                    // type.
                    if (ConditionBuilderDataContext != null && SelectedReturnType == "boolean" || IfThenStatementsDataContext != null && SelectedReturnType == "string")
                    {
                        string falseValue = string.Empty;
                        List<IfThenStatement> basicModeIfThenStatements = GetBasicModeIfThenStatements(ref falseValue);
                        // Regenerates code from the current basic-mode state and compares it,
                        // without encoding, with the editor code passed in.
                        var newCode = SelectedItem.GenerateBasicModeCode(basicModeIfThenStatements, SelectedReturnType.ToLeapDataType(), falseValue, ParameterList);

                        // Matching code keeps the existing basic-mode data contexts as they are.
                        if (newCode == code)
                        {
                            IsAdvancedMode = false;
                            result = true;
                        }
                        else
                        {
                            var defaultCode = DefaultCodeUtil.CreateDefaultCode(SelectedReturnType.ToLeapDataType());

                            if (!string.IsNullOrEmpty(code) || Convert.ToBase64String(Encoding.UTF8.GetBytes(code)) != defaultCode)
                            {
                                code = defaultCode;
                            }
                            // Otherwise the data contexts are rebuilt from SelectedItem's stored
                            // if-then data.
                            CreateBasicModeDataContext();
                            IsAdvancedMode = false;
                            result = true;
                        }
                    }
                    else
                    {
                        // With no matching data context for the type, a fresh one is built from
                        // SelectedItem.
                        CreateBasicModeDataContext();
                        IsAdvancedMode = false;
                        result = true;
                    }
                    // Runs after IsAdvancedMode has been cleared, so the basic-mode panels for the
                    // current type become visible.
                    SetBasicModeComponentsVisibility();
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
                ErrorHandlerUtils.ShowUnexpectedError(e);
            }
            return result;
        }

        /// <summary>
        /// Returns the parameter ids referenced by the condition builder for a boolean type, or by
        /// the if-then list otherwise. The matching data context must exist.
        /// </summary>
        private List<string> GetBasicModeParameterIds()
        {
            var returnType = SelectedReturnType.ToLeapDataType();
            if (returnType == LeapDataType.Boolean)
            {
                return ConditionBuilderDataContext.ParameterIds;
            }

            return IfThenStatementsDataContext.ParameterIds;
        }

        /// <summary>
        /// Each effective change swaps ReturnTypes to the list for the new mode.
        /// </summary>
        public bool IsAdvancedMode
        {
            get => _isAdvancedMode;
            set
            {
                if (SetProperty(ref _isAdvancedMode, value))
                {
                    LoadReturnTypes();
                }
            }
        }

        private void LoadReturnTypes()
        {
            ReturnTypes = IsAdvancedMode ? AdvancedModeReturnTypes : BasicModeReturnTypes;
        }

        /// <summary>
        /// The switch command discards SwitchToAdvancedMode's result. That method reports failures
        /// itself.
        /// </summary>
        private void InitCommands()
        {
            NewParameterCommand = new DelegateCommand(NewParameter);
            EditParameterCommand = new DelegateCommand<LeapFunctionParameter>(EditParameter);
            DeleteParameterCommand = new DelegateCommand<LeapFunctionParameter>(DeleteParameter);
            TestValueChangedCommand = new DelegateCommand(TestValueChanged);
            KeyDownEventCommand = new DelegateCommand<KeyEventArgs>(KeyDown);
            SaveCommand = new DelegateCommand(HandleBasicModeSave);
            SwitchToAdvancedModeCommand = new DelegateCommand(async () => { await SwitchToAdvancedMode(); });
        }

        /// <summary>
        /// Builds a blank parameter whose default value is an empty CalculationParameter mapping,
        /// and opens the input parameter dialog in "add" mode. The names of all existing parameters
        /// are passed as OtherParameterNames. ParameterAdded handles CalculationParameterAddedEvent
        /// on the same aggregator that is handed to the dialog.
        /// </summary>
        private void NewParameter()
        {
            try
            {
                LeapFunctionParameter functionParameter = new LeapFunctionParameter()
                {
                    DefaultValue = new LeapValue
                    {
                        MappingType = MappingType.CalculationParameter,
                        Value = string.Empty
                    }
                };

                InputParameterInput inputParameterInput = new InputParameterInput
                {
                    MappingInputContract = CreateMappingInputContract(functionParameter.DefaultValue, _ShowHidden),
                    Mode = "LeapFunctionParameter",
                    Action = "add",
                    Parameter = functionParameter,
                    OtherParameterNames = ParameterList.Select(a => a.Name).ToList(),
                    WindowTitle = LocalisationUtils.GetResource("addEditCalculationWindow_OpenMappingWindowCalculationParameter_Title"),
                    EventAggregator = _eventAggregator
                };

                _iuiApplicationFacadeService.ShowInputParametersDialog(inputParameterInput, null);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// The dialog works on the object returned by Clone, not the list entry. ParameterUpdated
        /// later swaps the result in by Id. Editing "b" among "a", "b" and "c" passes ["a", "c"] as
        /// OtherParameterNames.
        /// </summary>
        private void EditParameter(LeapFunctionParameter functionParameter)
        {
            try
            {
                LeapFunctionParameter parameter = (LeapFunctionParameter)functionParameter.Clone();
                List<string> otherParametersNames = ParameterList.Where(a => a.Name != parameter.Name).Select(a => a.Name).ToList();
                InputParameterInput inputParameterInput = new InputParameterInput()
                {
                    MappingInputContract = CreateMappingInputContract(parameter.DefaultValue, _ShowHidden),
                    Mode = "LeapFunctionParameter",
                    Action = "edit",
                    Parameter = parameter,
                    OtherParameterNames = otherParametersNames,
                    WindowTitle = LocalisationUtils.GetResource("addEditCalculationWindow_OpenMappingWindowCalculationParameter_Title"),
                    EventAggregator = _eventAggregator
                };

                _iuiApplicationFacadeService.ShowInputParametersDialog(inputParameterInput, null);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// Offers every binding source except none. A saved calculation, one with an Id, excludes
        /// itself from the mappings the user can choose; a new one excludes nothing.
        /// </summary>
        private MappingInputContract CreateMappingInputContract(LeapValue selectedMapping, bool showHidden = false)
        {
            var mapInputContract = new MappingInputContract()
            {
                CurrentDocument = _context.CurrentDocument,
                SelectedLeapValue = selectedMapping,
                AllowedBindingSources = BindingSourceUtil.GetAllBindingSourcesExceptNone(),
                ShowHidden = showHidden
            };

            if (!string.IsNullOrWhiteSpace(SelectedItem?.Id))
            {
                mapInputContract.MappingToExcludeFromList = SelectedItem;
                mapInputContract.MappingTypeToExclude = MappingType.Calculation;
            }

            return mapInputContract;
        }

        /// <summary>
        /// Only an explicit No stops the deletion; any other outcome of the box goes ahead.
        /// </summary>
        private void DeleteParameter(LeapFunctionParameter functionParameter)
        {
            try
            {
                var deleteFunctionParamResult = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = _ApplicationName,
                    Message = LocalisationUtils.GetResource("customMessageBox_ConfirmInputParamDeletion_Message"),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Warning
                });
                if (deleteFunctionParamResult?.Result == CustomMessageBoxResult.No)
                {
                    return;
                }

                // Remove changes the existing list in place, so the next line assigns a new list
                // instance to make the setter recount and republish.
                ParameterList.Remove(functionParameter);
                ParameterList = ParameterList.Select(p => p).ToList();
                UpdateParametersInEditor();
                _IsParametersModified = true;
                _RequireCalculation = true;
            }
            catch (Exception e)
            {
                _logger.Error(e);
                ErrorHandlerUtils.ShowUnexpectedError(e);
            }
        }

        /// <summary>
        /// Only marks the parameters as modified, which feeds IsModified on the advanced save.
        /// </summary>
        private void TestValueChanged()
        {
            _IsParametersModified = true;
        }

        private void KeyDown(KeyEventArgs e)
        {
            if (e.KeyboardDevice.Modifiers.HasFlag(ModifierKeys.Shift) && e.KeyboardDevice.Modifiers.HasFlag(ModifierKeys.Control) && Keyboard.IsKeyDown(Key.I) && e.IsDown)
            {
                OnOpenDevTools();
            }
        }

        /// <summary>
        /// Null or unknown names fall back to ReturnType.@string.
        /// </summary>
        private ReturnType ReturnTypeStringToReturnType(string returnType)
        {
            switch (returnType)
            {
                case "string": return ReturnType.@string;
                case "number": return ReturnType.number;
                case "boolean": return ReturnType.boolean;
                case "array": return ReturnType.array;
                case "image": return ReturnType.image;
                default: return ReturnType.@string;
            }
        }

        /// <summary>
        /// Any type without a case here maps to "string".
        /// </summary>
        private string LeapDataTypeToString(LeapDataType leapDataType)
        {
            switch (leapDataType)
            {
                case LeapDataType.String: return "string";
                case LeapDataType.Number: return "number";
                case LeapDataType.Boolean: return "boolean";
                case LeapDataType.Array: return "array";
                case LeapDataType.Image: return "image";
                default: return "string";
            }
        }

        /// <summary>
        /// Blocks the calling thread until the script finishes. Task.Run moves ExecuteCode to the
        /// thread pool, so its awaits do not resume on the calling thread.
        /// </summary>
        public void RunCode(string code)
        {
            CodeExecutionResult codeExecutionResult = Task.Run(() => ExecuteCode(code, this.ParameterList)).Result;
            ShowResultError = !codeExecutionResult.Success;
            // Args is always set before any step in ExecuteCode that can throw, so the join works
            // even after a failed run. It may then hold only the arguments converted before the
            // failure.
            string argsString = string.Join(", ", codeExecutionResult.Args);
            string argsStringWithFunctionName = "function " + codeExecutionResult.FunctionName + "(" + argsString + ")";
            // Quotes are added only when SelectedItem's stored ReturnDataType is String. A result
            // ok from calc(5) then shows as function calc(5) = "ok".
            if(SelectedItem.ReturnDataType == LeapDataType.String)
            {
                TestResult = argsStringWithFunctionName + " = \"" + codeExecutionResult.Result + "\"";
            }
            else
            {
                TestResult = argsStringWithFunctionName + " = " + codeExecutionResult.Result;
            }
        }

        /// <summary>
        /// Never throws: any failure is logged, its message becomes Result and Success stays false.
        /// </summary>
        private async Task<CodeExecutionResult> ExecuteCode(string code, List<LeapFunctionParameter> parameters)
        {
            CodeExecutionResult result = new CodeExecutionResult
            {
                Success = false,
                Result = string.Empty
            };

            var sessionId = _context.CurrentDocument.SessionId;
            var documentId = _context.CurrentDocument.DocumentId;
            SessionContext sessionContext = new SessionContext() { SessionId = sessionId, DocumentId = documentId };
            // FunctionName falls back to "Test" when there is no selected item.
            result.FunctionName = SelectedItem?.Name ?? "Test";

            try
            {
                List<object> args = new List<object>();
                result.Args = new List<string>();
                foreach (var p in parameters)
                {
                    // Each argument is converted from the parameter's default value, and its JSON
                    // form is kept for display. For example, the string x appears as "x" with
                    // quotes.
                    object v = DeserializeArg(p);
                    args.Add(v);
                    var vSerializedObject = JsonConvert.SerializeObject(v);
                    result.Args.Add(vSerializedObject);
                }
                List<string> parameterNames = parameters.Select(p => p.Name).ToList();
                string jsParameters = string.Join(", ", parameterNames);
                // Wraps the user's body in a named function with the parameter names in list
                // order. Name total, parameters a and b, and body return a+b; gives "function
                // total(a, b) {", the body, and "}" on separate lines.
                string jsFunction =
                    "function " + result.FunctionName + "(" + jsParameters + ") {" +
                    Environment.NewLine +
                    code +
                    Environment.NewLine +
                    "}";
                result.FunctionCode = jsFunction;

                // The arguments go in the same order as the parameter names. A fresh TOTP from
                // _tokenService is passed with each run.
                string decodedResult = await _ScriptRunner.ExecuteAsync(sessionContext, _context.CurrentDocument.Token, _tokenService.GenerateTOTP(), jsFunction, args.ToArray(), SelectedItem.ReturnDataType);
                result.Result = decodedResult;
                result.Success = true;
            }
            catch (Exception e)
            {
                _logger.Error(e);
                result.Result = e.Message;
                result.Success = false;
            }

            return result;
        }


        /// <summary>
        /// Array, Number and Boolean defaults are parsed as JSON, and an empty value gives [], 0 or
        /// false. Other types pass the raw string through. A Number default of "abc" fails to parse
        /// and is rethrown as an ArgumentException whose localised message includes the value and
        /// the type description.
        /// </summary>
        private object DeserializeArg(LeapFunctionParameter p)
        {
            try
            {
                switch (p.DataType)
                {
                    case LeapDataType.Array:
                        return string.IsNullOrEmpty(p.DefaultValue.Value) ? new object[] { } : JsonConvert.DeserializeObject(p.DefaultValue.Value);
                    case LeapDataType.Number:
                        return string.IsNullOrEmpty(p.DefaultValue.Value) ? 0 : JsonConvert.DeserializeObject(p.DefaultValue.Value);
                    case LeapDataType.Boolean:
                        return string.IsNullOrEmpty(p.DefaultValue.Value) ? false : JsonConvert.DeserializeObject(p.DefaultValue.Value);
                    default: return p.DefaultValue.Value;
                }
            }
            catch (Exception e)
            {
                throw new ArgumentException(
                    string.Format(LocalisationUtils.GetResource("messageBox_TypeConversion_Error"), p.DefaultValue.Value, p.DataType.GetDescription().ToProperCase()),
                    e
                );
            }
        }

        /// <summary>
        /// Used by IsCancelling. It returns an empty string without validating when basic mode
        /// holds only one untouched default condition. Otherwise it validates and returns generated
        /// code that has not been encoded.
        /// </summary>
        private string GetBasicModeCode()
        {
            var falseValue = string.Empty;
            var ifThenStatements = GetBasicModeIfThenStatements(ref falseValue);

            // If we have a single if-then for basic mode, allow skip validation when all cards are deleted.
            if (ifThenStatements.Count == 1 && !IsValidationRequiredForIfThenStatement(ifThenStatements.First()))
            {
                return string.Empty;
            }

            ConditionBuilderHelper.ValidateExpressions(ifThenStatements);

            var type1 = SelectedReturnType.ToLeapDataType();
            return SelectedItem.GenerateBasicModeCode(ifThenStatements, type1, falseValue, ParameterList);
        }

        /// <summary>
        /// Validation is skipped only for a statement whose single expression is the default one.
        /// </summary>
        private bool IsValidationRequiredForIfThenStatement(IfThenStatement ifThenStatement)
        {
            return !(ifThenStatement.Expressions.Count == 1 && IsDefaultExpression(ifThenStatement.Expressions.First()));
        }

        private bool IsDefaultExpression(BooleanExpression expression)
        {
            // An expression counts as default when its left operand is a Parameter with no
            // ParameterId, and its right operand is a Value with no ParameterId.
            return expression.LeftOperand.Type == OperandTypes.Parameter && (string.IsNullOrWhiteSpace(expression.LeftOperand.ParameterId) &&
                                                                             expression.RightOperand.Type == OperandTypes.Value && string.IsNullOrWhiteSpace(expression.RightOperand.ParameterId));
        }

        /// <summary>
        /// Any exception, including a failed validation, is logged and shown, and the dialog stays
        /// open, because CloseAction runs only at the end.
        /// </summary>
        public void HandleBasicModeSave()
        {
            try
            {
                var falseValue = string.Empty;
                var ifThenStatements = GetBasicModeIfThenStatements(ref falseValue);

                ConditionBuilderHelper.ValidateExpressions(ifThenStatements);

                // The statements are stored on the function before Save, so the generated code and
                // the saved item agree.
                SelectedItem.IfThenStatements = ifThenStatements;

                // An empty or null ParameterList falls back to the function's own Parameters.
                if (ParameterList == null || ParameterList.Count == 0) ParameterList = SelectedItem?.Parameters?.ToList();

                var returnType = SelectedReturnType.ToLeapDataType();
                // A boolean calculation keeps no false value.
                SelectedItem.FalseValue = returnType != LeapDataType.Boolean ? falseValue : string.Empty;
                var newCode = SelectedItem.GenerateBasicModeCode(SelectedItem.IfThenStatements, returnType, SelectedItem.FalseValue, ParameterList).Base64Encode();

                // Compares the encoded code with the stored code. Parameter-only changes do not
                // count here, but _RequireCalculation still feeds the recalculation flag.
                IsModified = !Equals(SelectedItem.Code, newCode);
                ChangesRequireRecalculation = _RequireCalculation || IsModified;

                Save(newCode);

                UpdateTree();

                // Set before closing, as IsCancelling does when it allows the dialog to close.
                HasExecutedCancel = true;
                DialogResult = true;
                CloseAction();
            }
            catch (AggregateException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName);
            }
            catch (ValidationException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, _applicationName, "Unable to save calculation");
            }
        }

        /// <summary>
        /// Clears the basic-mode data, runs the code against the current parameters and saves it
        /// encoded. A failed run throws a ValidationException, which is shown while the dialog
        /// stays open.
        /// </summary>
        public void HandleAdvancedModeSave(string code)
        {
            try
            {
                SelectedItem.IfThenStatements.Clear();
                SelectedItem.FalseValue = string.Empty;
                ValidateCode(code);
                var newCode = code.Base64Encode();

                var codeChanged = !Equals(SelectedItem.Code, newCode);
                // Unlike the basic save, parameter or test-value edits alone mark the function as
                // modified.
                IsModified = _IsParametersModified || codeChanged;
                ChangesRequireRecalculation = _RequireCalculation || codeChanged;

                Save(newCode);

                UpdateTree();

                HasExecutedCancel = true;
                DialogResult = true;
                CloseAction();
            }
            catch (AggregateException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName);
            }
            catch (ValidationException ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowExpectedError(ex, _applicationName);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, _applicationName);
            }
        }

        /// <summary>
        /// Copies the saved name, type, description and wrapped parameters onto the tree item. Only
        /// the "add" action inserts the item: it goes at NextIndex, or is appended when NextIndex
        /// is -1.
        /// </summary>
        private void UpdateTree()
        {
            _input.CurrentItem.DisplayText = SelectedItem.Name;
            _input.CurrentItem.ReturnDataType = SelectedItem.ReturnDataType;
            _input.CurrentItem.Description = SelectedItem.Description;
            _input.CurrentItem.Parameters = new System.Collections.ObjectModel.ObservableCollection<LeapFunctionParameterModel>(SelectedItem.Parameters.Select((a) =>
            {
                return new LeapFunctionParameterModel(a);

            }));

            if (_input.Action == "add")
            {
                if (_input.NextIndex == -1)
                {
                    _input.Tree.Add(_input.CurrentItem);
                }
                else
                {
                    _input.Tree.Insert(_input.NextIndex, _input.CurrentItem);
                }
            }
        }

        /// <summary>
        /// An empty code string fails at once. Otherwise the code is run, and a failed run's
        /// message becomes the validation error.
        /// </summary>
        private void ValidateCode(string code)
        {
            if (string.IsNullOrEmpty(code))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_CodeIsRequired_Error"));
            }

            CodeExecutionResult codeExecutionResult = Task.Run(() => ExecuteCode(code, this.ParameterList)).Result;
            if (!codeExecutionResult.Success)
            {
                throw new ValidationException(codeExecutionResult.Result);
            }
        }

        /// <summary>
        /// Applies a function rename across the document. The renaming service returns the changed
        /// field ids, each renamed prompt parameter is published, the fields are updated, and
        /// RefreshCalculationsEvent is raised.
        /// </summary>
        private void RenameFunctionReferences()
        {
            _changedFields.Clear();
            _changedFields = _parameterRenamingService.RenameReferences(SelectedItem);

            foreach (LeapAskPromptParameter l in _parameterRenamingService.RenamedPromptParameters(SelectedItem))
            {
                _eventAggregator.GetEvent<QuestionPromptParameterUpdatedEvent>().Publish(l);
            }

            _customXmlService.UpdateFields(_context.CurrentDocument, _changedFields);
            _eventAggregator.GetEvent<RefreshCalculationsEvent>().Publish();
        }

        /// <summary>
        /// Validation runs before any property of SelectedItem is touched, so a rejected save
        /// leaves the function unchanged.
        /// </summary>
        private void Save(string code)
        {
            _changedFields = new List<string>();

            ValidateInputs();

            SelectedItem.Name = Name;
            SelectedItem.Description = Description;
            SelectedItem.ReturnDataType = SelectedReturnType.ToLeapDataType();
            SelectedItem.Code = code;
            // Basic mode keeps only the parameters that the active data context references.
            // Advanced mode keeps the whole list.
            SelectedItem.Parameters = IsAdvancedMode ? ParameterList : ParameterList.Where(p => GetBasicModeParameterIds().Contains(p.Id)).ToList();
            SelectedItem.Mode = IsAdvancedMode ? LeapFunctionModes.Advanced : LeapFunctionModes.Basic;

            // A new function gets a GUID Id. _originalName is set to its name, so the rename steps
            // below do not run for it.
            if (string.IsNullOrWhiteSpace(SelectedItem.Id))
            {
                SelectedItem.Id = Guid.NewGuid().ToString();
                _originalName = SelectedItem.Name;

                if (string.IsNullOrWhiteSpace(SelectedItem.Code))
                {
                    SelectedItem.Code = DefaultCodeUtil.CreateDefaultCode(SelectedItem.ReturnDataType).Base64Encode();
                }
            }

            // An add inserts at NextIndex. Every other action passes -1 to AddOrUpdate.
            if (_input.Action == "add")
            {
                _leapFunctionService.AddOrUpdate(SelectedItem, _input.NextIndex);
            }
            else
            {
                _leapFunctionService.AddOrUpdate(SelectedItem, -1);
            }

            // Must run before _originalName is reset, because UpdateContentControlsTitle compares
            // against the old name.
            UpdateContentControlsTitle(SelectedItem);
            // The session service receives the old name alongside the updated function.
            _documentCalculationSessionService.UpdateCalculation(SelectedItem, _originalName);
            _changedFields.Add("LEAPFunction/" + SelectedItem.Id);
            _customXmlService.UpdateFields(_context.CurrentDocument, _changedFields);

            // After a rename, references are updated and the new name becomes the baseline for the
            // next save.
            if (_originalName != SelectedItem.Name)
            {
                RenameFunctionReferences();
                _originalName = SelectedItem.Name;
            }
        }

        /// <summary>
        /// Does nothing unless the name changed. Content controls are split into repeating sections
        /// and the rest, so that plain controls are matched against AlbeRel fields and repeating
        /// sections against LeapTableField fields mapped to this function's Id.
        /// </summary>
        private void UpdateContentControlsTitle(LeapFunction func)
        {
            if (_originalName != func.Name)
            {
                TalveRexumentInfo currentDocument = _context.CurrentDocument;
                IList<ContentControl> allContentControls = ContentControlUtils.GetAllContentControls(currentDocument.WordDocument);
                IEnumerable<ContentControl> repeatingSections = allContentControls.Where(cc => cc.Type == WdContentControlType.wdContentControlRepeatingSection);
                List<ContentControl> otherContentControls = allContentControls.Except(repeatingSections).ToList();

                List<string> fields = _customXmlService.GetFields<AlbeRel>(currentDocument, a => a.Mapping == func.Id).Select(a => a.Id).ToList();
                if (fields.Count > 0)
                {
                    foreach (ContentControl contentControl in otherContentControls.Where(cc => fields.Contains(ContentControlUtils.ParseIdOnTag(cc.Tag))))
                    {
                        // A function renamed to Total titles plain controls "Total" and repeating
                        // sections "RepeatingSection - Total".
                        contentControl.Title = func.Name;
                    }
                }

                List<string> tableFields = _customXmlService.GetFields<LeapTableField>(currentDocument, a => a.Mapping == func.Id).Select(a => a.Id).ToList();
                if (tableFields.Count > 0)
                {
                    foreach (ContentControl contentControl in repeatingSections.Where(cc => tableFields.Contains(ContentControlUtils.ParseIdOnTag(cc.Tag))))
                    {
                        contentControl.Title = "RepeatingSection - " + func.Name;
                    }
                }
            }
        }

        /// <summary>
        /// The checks run in order, and the first failure throws. A blank name fails first, then a
        /// name such as "my calc" that is not a valid identifier, then a name used by another
        /// function.
        /// </summary>
        private void ValidateInputs()
        {
            if (string.IsNullOrWhiteSpace(Name))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_CompleteNameField_Error"));
            }

            if (!FieldNameValidationUtil.IsValidLanguageIndependentIdentifier(Name))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_RemoveSpecialChars_Error"));
            }

            if (IsAlreadyExists(Name, SelectedItem.Id))
            {
                throw new ValidationException(LocalisationUtils.GetResource("messageBox_FunctionDuplication_Error"));
            }
        }

        /// <summary>
        /// Both operands of &amp; are evaluated, which gives the same result as &amp;&amp;. A
        /// function with the same name but a different Id counts as a duplicate.
        /// </summary>
        private bool IsAlreadyExists(LeapFunction func)
        {
            return _leapFunctionList.Any(a => a.Name == func.Name & a.Id != func.Id);
        }

        /// <summary>
        /// For a new function with no Id, any existing function with the same name counts as a
        /// duplicate.
        /// </summary>
        private bool IsAlreadyExists(string name, string id)
        {
            return _leapFunctionList.Any(a => a.Name == name & a.Id != id);
        }

        /// <summary>
        /// Returns true when the dialog may close, and then sets HasExecutedCancel. Any detected
        /// change in name, description or code shows a Yes/No box, and only Yes returns true.
        /// </summary>
        public bool IsCancelling(string code = null)
        {
            var saveChanges = true;
            if (!IsAdvancedMode)
            {
                try
                {
                    // In basic mode the incoming code is replaced by the encoded generated code. A
                    // validation failure keeps the incoming code, which defaults to null.
                    code = Convert.ToBase64String(Encoding.UTF8.GetBytes(GetBasicModeCode()));
                }
                catch (ValidationException ex)
                {
                    // Inform developers that this is an expected exception.
                    _logger.Debug(ex, "Ignoring ValidationException during IsCancelling.");
                }
            }

            var changeName = Name != SelectedItem.Name;
            var changeDescription = Description != SelectedItem.Description;
            // Blank code always counts as a change. With only the default condition,
            // GetBasicModeCode returns "", whose Base64 form is also "", so the prompt appears.
            var changeCode = string.IsNullOrWhiteSpace(code) || code != SelectedItem.Code;

            if (changeName || changeDescription || changeCode)
            {
                var cancelResult = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_CancelCommand_Label"),
                    Message = LocalisationUtils.GetResource("customMessageBox_UnsavedChanges_Message"),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Question
                });


                saveChanges = cancelResult?.Result == CustomMessageBoxResult.Yes;
            }

            if (saveChanges)
            {
                HasExecutedCancel = true;
            }
            return saveChanges;
        }

        /// <summary>
        /// Set by both save handlers and by IsCancelling when it lets the dialog close.
        /// </summary>
        public bool HasExecutedCancel
        {
            get => _hasExecutedCancel;
            set => SetProperty(ref _hasExecutedCancel, value);
        }

        #region Snippets Menu

        private readonly IMediator _Mediator;
        private bool _hasExecutedCancel;
        private bool _isAdvancedMode;

        /// <summary>
        /// Keeps the snippets whose names contain the search text, compared without case. For
        /// example, "date" matches "Format Date".
        /// </summary>
        private void ApplySearchToSnippetList()
        {
            FilteredSnippetList = SnippetList.Where(s =>
                s.Name.IndexOf(SnippetSearchText, StringComparison.InvariantCultureIgnoreCase) >= 0
            ).ToList();
        }

        #endregion

        #region Show Hidden

        /// <summary>
        /// A null payload is ignored. Otherwise the dynamic cast converts the payload to bool at
        /// run time, and a non-bool value throws.
        /// </summary>
        private void ShowHiddenSettingUpdated(object showHidden)
        {
            if (showHidden == null)
                return;

            _ShowHidden = (dynamic)showHidden;
        }

        #endregion

        /// <summary>
        /// A "string" return type gets an if-then list. Every other type gets a condition builder.
        /// </summary>
        private void CreateBasicModeDataContext()
        {
            if (SelectedReturnType == "string")
            {
                IfThenStatementsDataContext = CreateIfThenStatementsDataContext();
            }
            else
            {
                ConditionBuilderDataContext = CreateConditionBuilderDataContext();
            }
        }
    }
}
