/*
 * View model behind a dialog where a script function's code and its parameter list are edited,
 * tried out and saved. New and edited parameters go out through the facade's input-parameter
 * dialog, and they come back through aggregator events that replace ParameterList. Each change to
 * ParameterList is turned into a declaration string and raised through OnEditorParametersChanged.
 * RunCode wraps the editor text in a function, runs it with the parameters' default values and
 * writes a readable call and its result to TestResult. HandleSave writes the encoded code and the
 * parameters back onto SelectedItem, sets the change flags and closes the dialog. InitData must
 * run before any command that reads _Context or _ScriptRunner.
 */
using ElriZa.JS.Contracts.Models;
using ElriZa.Services;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Facade;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Utilities.Extensions;
using ElriZa.Services.Logging;
using MediatR;
using Newtonsoft.Json;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using ElriZa.Robin.Utility;
using ElriZa.Robin.InputParameter;
using ValbeLio.Api.Model;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Utils;
using ElriZa.Content.Contracts.Models;
using ElriZa.Robin.Calculations;
using Environment = System.Environment;
using Timer = System.Timers.Timer;

namespace ElriZa.Robin.CodeEditor
{
    public class CodeEditorViewModel : BindableBase
    {
        #region Fields
        private readonly ILogger _logger = LoggerFactory.Create<CodeEditorViewModel>();
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private readonly ITokenService _tokenService;
        private string _RecentDefaultJsPathTable;
        private string _RecentDefaultJsPathTableFileOrder;
        /// <summary>
        /// Started by ParentSizeChanged and stopped by ResizeFinished once 800 ms have elapsed.
        /// </summary>
        private Timer _ResizeTimer;
        /// <summary>
        /// Set in InitData, because the runner type depends on the document held by the context.
        /// </summary>
        private IValueProvider _ScriptRunner;
        private readonly IMediator _Mediator;
        private readonly IEventAggregator _eventAggregator;
        private readonly string _ApplicationName;
        #endregion

        #region Properties
        /// <summary>
        /// Called by HandleSave after a successful save. It must be assigned before then, or the
        /// null call throws and is reported as an error instead of closing the dialog.
        /// </summary>
        public Action CloseAction { get; set; }

        /// <summary>
        /// Only HandleSave sets this, and only to true. It stays null when the dialog closes any
        /// other way.
        /// </summary>
        public bool? DialogResult { get; set; }

        /// <summary>
        /// Supplied by InitData. Session, token, document and content-development flag all come
        /// from here.
        /// </summary>
        private CodeEditorContext _Context;
        /// <summary>
        /// Kept in step with ShowHiddenSettingUpdatedEvent and passed into each mapping contract
        /// built for the parameter dialog.
        /// </summary>
        private bool _ShowHidden;

        public ImageSource BrandIconSource { get; set; }

        /// <summary>
        /// Worked out only in HandleSave, from _RequireCalculation or a change in code.
        /// </summary>
        public bool ChangesRequireRecalculation { get; private set; }

        /// <summary>
        /// Worked out only in HandleSave, from _IsParametersModified or a change in code.
        /// </summary>
        public bool IsModified { get; private set; }

        /// <summary>
        /// Set by parameter add, update and delete, and also by test-value edits. A test-value edit
        /// alone therefore marks the function modified without requiring recalculation.
        /// </summary>
        private bool _IsParametersModified { get; set; }

        private bool _RequireCalculation { get; set; }

        private string _TestResult;
        public string TestResult
        {
            get { return _TestResult; }
            set { SetProperty(ref _TestResult, value); }
        }
        private bool _EditorLoading = true;
        public bool EditorLoading
        {
            get { return _EditorLoading; }
            set { SetProperty(ref _EditorLoading, value); }
        }

        private LeapFunction _SelectedItem;
        public LeapFunction SelectedItem
        {
            get { return _SelectedItem; }
            set
            {
                // ParameterList takes the function's own list object, or null when value is null.
                // Later changes build new lists, so the function's list stays as it was until
                // HandleSave assigns ParameterList back.
                SetProperty(ref _SelectedItem, value);
                ParameterList = value?.Parameters;
            }
        }

        private List<LeapFunctionParameter> _ParameterList;
        public List<LeapFunctionParameter> ParameterList
        {
            get { return _ParameterList; }
            set { SetProperty(ref _ParameterList, value); }
        }

        public DelegateCommand<LeapFunctionParameter> DeleteParameterCommand { get; private set; }
        public DelegateCommand<LeapFunctionParameter> EditParameterCommand { get; private set; }
        public DelegateCommand NewParameterCommand { get; private set; }

        public DelegateCommand TestValueChangedCommand { get; private set; }

        public DelegateCommand<KeyEventArgs> KeyDownEventCommand { get; private set; }
        #endregion

        #region Delegates and Events

        public delegate void EditorParametersChangedEventHandler(string context);
        /// <summary>
        /// Both events start with an empty delegate, so raising them with no subscriber does not
        /// throw.
        /// </summary>
        public event EditorParametersChangedEventHandler OnEditorParametersChanged = delegate { };

        public delegate void OpenDevToolsEventHandler();
        public event OpenDevToolsEventHandler OnOpenDevTools = delegate { };
        #endregion

        #region Constructor
        public CodeEditorViewModel(IUIApplicationFacadeService iuiApplicationFacadeService, IEventAggregator eventAggregator)
        {
            _eventAggregator = eventAggregator;
            _iuiApplicationFacadeService = iuiApplicationFacadeService;
            // These services come from the service locator. The facade and the event aggregator
            // are injected.
            _tokenService = ServiceLocator.Resolve<ITokenService>();
            _Mediator = ServiceLocator.Resolve<IMediator>();
            var metaOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            _ApplicationName = metaOptions.ApplicationName;
            BrandIconSource = metaOptions.ApplicationIcon.ToImageSource();
            InitResizer();
            InitCommands();
            // NewParameter and EditParameter hand _eventAggregator to the dialog, and these
            // handlers are the only code here that applies added or updated parameters to
            // ParameterList.
            _eventAggregator.GetEvent<CalculationParameterAddedEvent>().Subscribe(ParameterAdded);
            _eventAggregator.GetEvent<CalculationParameterUpdatedEvent>().Subscribe(ParameterUpdated);
            _eventAggregator.GetEvent<ShowHiddenSettingUpdatedEvent>().Subscribe(ShowHiddenSettingUpdated);
        }

        private void ParameterAdded(LeapFunctionParameter param)
        {
            // A null payload is ignored, so the list and the change flags stay as they are.
            if (param == null)
            {
                return;
            }

            // Concat and ToList build a new list. SetProperty compares list references, so an
            // in-place Add would raise no change notification.
            ParameterList = ParameterList.Concat(new[] { param }).ToList();
            UpdateParametersInEditor();

            _IsParametersModified = true;
            _RequireCalculation = true;
        }

        private void ParameterUpdated(LeapFunctionParameter param)
        {
            if (param == null)
            {
                return;
            }

            // The match is by Id, and every entry with that Id is replaced. If no Id matches, the
            // list content is unchanged but the flags are still set.
            ParameterList = ParameterList.Select(p => p.Id == param.Id ? param : p).ToList();
            UpdateParametersInEditor();

            _IsParametersModified = true;
            _RequireCalculation = true;
        }

        /// <summary>
        /// The payload is dynamic, so the assignment below converts it to bool at runtime, and it
        /// must be a bool for that to work.
        /// </summary>
        private void ShowHiddenSettingUpdated(dynamic showHidden)
        {
            if (showHidden == null)
            {
                return;
            }

            _ShowHidden = showHidden;
        }

        public void InitData(CodeEditorContext context, LeapFunction func)
        {
            _Context = context;
            // The document's UseRenraRiaServices flag picks the runner: true selects the design
            // server service, false the local service.
            _ScriptRunner = ServiceLocator.Resolve<ValueProviderFactory>().Resolve(_Context.CurrentDocument.UseRenraRiaServices ? CommunicationServiceType.DesignServerService : CommunicationServiceType.LocalService);
            // Assigned last, so that ParameterList is filled once the context and runner exist.
            SelectedItem = func;
        }

        private void InitResizer()
        {
            _ResizeTimer = new Timer();
            _ResizeTimer.Interval = 800;
            _ResizeTimer.Elapsed += (sender, e) => ResizeFinished();
        }
        #endregion

        #region Event Handlers

        public void ParentSizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Each size change starts the timer. The elapsed handler runs on a thread-pool thread,
            // not the UI thread.
            _ResizeTimer.Start();
        }

        #endregion

        #region Private Methods
        private void ResizeFinished()
        {
            _ResizeTimer.Stop();
        }

        private void InitCommands()
        {
            NewParameterCommand = new DelegateCommand(NewParameter);
            EditParameterCommand = new DelegateCommand<LeapFunctionParameter>(EditParameter);
            DeleteParameterCommand = new DelegateCommand<LeapFunctionParameter>(DeleteParameter);
            TestValueChangedCommand = new DelegateCommand(TestValueChanged);
            KeyDownEventCommand = new DelegateCommand<KeyEventArgs>(KeyDown);
        }

        private void NewParameter()
        {
            try
            {
                // A new parameter starts as Text with an empty default value.
                var contract = new LeapFunctionParameter() { DefaultValue = new LeapValue() { MappingType = MappingType.Text, Value = string.Empty } };
                var input = new InputParameterInput
                {
                    MappingInputContract = CreateMappingInputContract(contract.DefaultValue, _ShowHidden),
                    Mode = "LeapFunctionParameter",
                    Action = "add",
                    Parameter = contract,
                    OtherParameterNames = ParameterList.Select(a => a.Name).ToList(),
                    WindowTitle = "Calculation Parameter",
                    EventAggregator = _eventAggregator
				};

                // The dialog's result is not read here. An added parameter returns through
                // CalculationParameterAddedEvent.
                _iuiApplicationFacadeService.ShowInputParametersDialog(input, null);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quill", "");
            }
        }

        private void EditParameter(LeapFunctionParameter functionParameter)
        {
            try
            {
                // The dialog works on a clone, so the list entry stays as it was until an update
                // event replaces it by Id.
                var parameter = (LeapFunctionParameter)functionParameter.Clone();
                // Entries sharing the edited name are left out. Example: with names a, b, c and b
                // being edited, this gives [a, c].
                var otherParameterNames = ParameterList.Where(a => a.Name != parameter.Name).Select(a => a.Name).ToList();

                var input = new InputParameterInput
                {
                    MappingInputContract = CreateMappingInputContract(parameter.DefaultValue, _ShowHidden),
                    Mode = "LeapFunctionParameter",
                    Action = "edit",
                    Parameter = parameter,
                    OtherParameterNames = otherParameterNames,
                    WindowTitle = "Calculation Parameter",
                    EventAggregator = _eventAggregator

                };

                _iuiApplicationFacadeService.ShowInputParametersDialog(input, null);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quill", "");
            }
        }

        private MappingInputContract CreateMappingInputContract(LeapValue selectedMapping, bool showHidden = false)
        {
            // Reads _Context, so InitData must already have run.
            var model = new MappingInputContract
            {
                ContentDevelopmentEnabled = _Context.ContentDevelopmentEnabled,
                CurrentDocument = _Context.CurrentDocument,
                SelectedLeapValue = selectedMapping,
                AllowedBindingSources = BindingSourceUtil.GetAllBindingSourcesExceptNone(),
            };

            // A function with no Id, or a blank one, excludes nothing, so every mapping type stays
            // selectable.
            if (!string.IsNullOrWhiteSpace(SelectedItem?.Id))
            {
                model.MappingToExcludeFromList = SelectedItem;
                // Exclude itself when you want to Map another Calculation to the Input Parameter of itself
                model.MappingTypeToExclude = MappingType.Calculation;
            }

            model.ShowHidden = showHidden;

            return model;
        }

        private void DeleteParameter(LeapFunctionParameter functionParameter)
        {
            try
            {
                // If No: do nothing.
                // If Yes: remove the existing item from the grid.
                CustomMessageBoxInput customMessageBoxInput = new CustomMessageBoxInput();
                customMessageBoxInput.WindowTitle = _ApplicationName;
                customMessageBoxInput.Message = LocalisationUtils.GetResource("customMessageBox_ConfirmInputParamDeletion_Message");
                customMessageBoxInput.Button = CustomMessageBoxButton.YesNo;
                customMessageBoxInput.Icon = MessageBoxImage.Warning;

                var output = CustomMessageBoxWindow.ShowCustomMessageBox(customMessageBoxInput);

                // Only an explicit No cancels. A null output or any other result goes on with the
                // delete.
                if (output?.Result == CustomMessageBoxResult.No)
                {
                    return;
                }

                // A copy is made so that the new reference set below raises a change notification.
                var remainingParameters = ParameterList.Select(p=>p).ToList();
                // Remove takes out the first element equal to the argument. If none is found, the
                // list stays the same but is still reassigned and the flags are set.
                remainingParameters.Remove(functionParameter);

                // trigger ParameterList property changed
                ParameterList = remainingParameters;

                UpdateParametersInEditor();

                _IsParametersModified = true;
                _RequireCalculation = true;
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quill", "");
            }
        }

        private void TestValueChanged()
        {
            // Only the modified flag is set. Test values do not require recalculation.
            _IsParametersModified = true;
        }

        private void KeyDown(KeyEventArgs e)
        {
            if (e.KeyboardDevice.Modifiers.HasFlag(ModifierKeys.Control) && e.KeyboardDevice.Modifiers.HasFlag(ModifierKeys.Shift)
                && Keyboard.IsKeyDown(Key.I) && e.IsDown)
            {
                OnOpenDevTools();
            }
        }

        /// <summary>
        /// Public, so it can also be called from outside, for example to send the first
        /// declarations to the editor.
        /// </summary>
        public void UpdateParametersInEditor()
        {
            var context = BuildContextFromParameters(ParameterList);
            OnEditorParametersChanged(context);
        }

        /// <summary>
        /// Each parameter becomes one declaration, with all declarations joined and no separator.
        /// An Array parameter named items gives "declare var items: Array&lt;any&gt;;". Other types
        /// use the enum's description text.
        /// </summary>
        private string BuildContextFromParameters(IList<LeapFunctionParameter> parameters)
        {
            var result = new StringBuilder();
            foreach (var p in parameters)
            {
                var type = p.DataType == DataType.Array
                    ? "Array<any>"
                    : p.DataType.GetDescription();
                result.Append("declare var " + p.Name + ": " + type + ";");
            }
            return result.ToString();
        }

        /// <summary>
        /// Because this is async void, no caller can observe failures, so the outer catch reports
        /// them itself.
        /// </summary>
        public async void RunCode(string code)
        {
            try
            {
                var context = new SessionContext
                {
                    SessionId = _Context.CurrentDocument.SessionId
                };

                // Without a selected function, the wrapper is named Test.
                var functionName = SelectedItem?.Name ?? "Test";
                var args = new List<object>();
                var paramsForDisplay = new List<string>();
                foreach (var p in ParameterList)
                {
                    var arg = SerializeArg(p);
                    args.Add(arg);

                    // Text values are quoted for display only. Text abc shows as "abc" and Whole 5
                    // shows as 5.
                    var formatted = p.DataType == DataType.Text
                        ? "\"" + p.DefaultValue.Value + "\""
                        : p.DefaultValue.Value;
                    paramsForDisplay.Add(formatted);
                }

                var parameterNames = ParameterList.Select(p => p.Name).ToList();
                var parameterNamesDivider = String.Join(", ", parameterNames);
                // Example: name Sum, parameters a and b, code "return a+b;" gives "function Sum(a,
                // b) {", the code on its own line, then "}".
                var fullCode = $"function {functionName}({parameterNamesDivider}) {{{Environment.NewLine}{code}{Environment.NewLine}}}";
                var result = string.Empty;
                // Execution failures become the result text, so TestResult shows the error message
                // and no error dialog opens.
                try
                {
                    // A fresh TOTP is generated for every run and sent together with the document
                    // token and session id.
                    result = await _ScriptRunner.ExecuteAsync(context, _Context.CurrentDocument.Token, _tokenService.GenerateTOTP(), fullCode, args.ToArray(),
                        SelectedItem.ReturnDataType);
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                    result = ex.Message;
                }

                var paramsForDisplayDivider = String.Join(", ", paramsForDisplay);
                var functionCallForDisplay = $"function {functionName}({paramsForDisplayDivider})";

                // A Text return is quoted. Example: function Sum("x", 2) = "hi". Other return
                // types are shown unquoted.
                TestResult = SelectedItem.ReturnDataType == DataType.Text ? $"{functionCallForDisplay} = \"{result}\"" : $"{functionCallForDisplay} = {result}";
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, null);
            }
        }

        /// <summary>
        /// Array, Whole and TrueFalse defaults are parsed as JSON so the script receives typed
        /// values. If parsing fails, each falls back, for example "abc" for a Whole gives 0. Any
        /// other type is passed as the raw string.
        /// </summary>
        private dynamic SerializeArg(LeapFunctionParameter p)
        {
            switch (p.DataType)
            {
                case DataType.Array:
                    try
                    {
                        return JsonConvert.DeserializeObject(p.DefaultValue.Value);
                    }
                    catch (Exception ex)
                    {
                        _logger.Debug(ex);
                        // A bad Array default gives an empty array rather than aborting the run.
                        return new object[] { };
                    }

                case DataType.Whole:
                    try
                    {
                        return JsonConvert.DeserializeObject(p.DefaultValue.Value);
                    }
                    catch (Exception ex)
                    {
                        _logger.Debug(ex);
                        return 0;
                    }
                case DataType.TrueFalse:
                    try
                    {
                        return JsonConvert.DeserializeObject(p.DefaultValue.Value);
                    }
                    catch (Exception ex)
                    {
                        _logger.Debug(ex);
                        // A bad TrueFalse default gives false.
                        return false;
                    }
                default:
                    return p.DefaultValue.Value;
            }
        }

        public void HandleSave(string code)
        {
            try
            {
                // Null or empty code throws here. The catch shows the error and the dialog stays
                // open, with nothing written back.
                ValidateCode(code);
                string base64Code = code.Base64Encode();

                // The stored Code is already encoded, so the comparison is done on the encoded
                // form. The same text gives the same base64 and counts as unchanged.
                bool hasEditorContentChanged = !string.Equals(SelectedItem.Code, base64Code);
                SelectedItem.Code = base64Code;
                SelectedItem.Parameters = ParameterList;
                // The flags are set before the close so that whoever opened the dialog can read
                // them afterwards.
                IsModified = _IsParametersModified || hasEditorContentChanged;
                ChangesRequireRecalculation = _RequireCalculation || hasEditorContentChanged;

                DialogResult = true;
                CloseAction();
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Quill", "");
            }
        }

        private void ValidateCode(string code)
        {
            if (string.IsNullOrEmpty(code))
            {
                // Only null or empty code is rejected. Code made only of whitespace passes.
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_CodeIsRequired_Error"));
            }
        }
        #endregion
    }
}
