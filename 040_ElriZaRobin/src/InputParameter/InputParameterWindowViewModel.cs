/*
 * Drives a dialog that adds or edits one input parameter: a function parameter with a chosen data
 * type, or a question prompt parameter, depending on the context's mode. InitData must be called
 * after construction. It stores the context, builds the mapping child view model and runs Init,
 * which sets up the data types, loads an existing parameter for editing and fills the label texts.
 * Saving validates the mapping and the name, builds a parameter object and publishes an added or
 * updated event through the context's event aggregator. It then records the name in the caller's
 * list of other names, so later saves reject it as a duplicate.
 */
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Calculations;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.JSPaths;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Questions;
using ElriZa.Services.DI;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using ElriZa.Robin.Facade;


namespace ElriZa.Robin.InputParameter
{
    public class InputParameterWindowViewModel : BindableBase
    {
        /// <summary>
        /// The mode is compared with this string throughout; any other mode value is handled as a
        /// question prompt parameter.
        /// </summary>
        private const string ModeLeapFunctionParameter = "LeapFunctionParameter";

        /// <summary>
        /// This is the same list object as the context's OtherParameterNames, so names added or
        /// removed on save are visible to the caller.
        /// </summary>
        List<string> _otherParameterNames;
        /// <summary>
        /// Set from context.Action being "add". Reset sets it back to true, so the next save
        /// publishes an added event with a fresh Id.
        /// </summary>
        bool _isNew;
        /// <summary>
        /// Starts on. InitEditMode turns it off when the loaded name is not the generated one, so a
        /// hand-written name is not overwritten.
        /// </summary>
        private bool _isAutoCalculateNameOn = true;
        InputParameterInput _context;
        private IEventAggregator _eventAggregator;
        private readonly IUIApplicationFacadeService _uiApplicationFacadeService;

        public DelegateCommand SaveCommand { get; private set; }
        public DelegateCommand SaveAndNewCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        public DelegateCommand MappingSelectionChangedCommand { get; private set; }


        /// <summary>
        /// The commands are built without a can-execute check, so they stay enabled and validation
        /// happens only inside Save.
        /// </summary>
        public InputParameterWindowViewModel(IUIApplicationFacadeService uiApplicationFacadeService)
        {
            _uiApplicationFacadeService = uiApplicationFacadeService;
            var options = ServiceLocator.Resolve<IAppMetaOptions>();
            BrandIconSource = options.ApplicationIcon.ToImageSource();
            SaveCommand = new DelegateCommand(ExecuteSaveCommand);
            SaveAndNewCommand = new DelegateCommand(ExecuteSaveAndNewCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            MappingSelectionChangedCommand = new DelegateCommand(ExecuteMappingSelectionChangedCommand);
        }

        /// <summary>
        /// Must run before any command executes, because the commands read _context,
        /// _eventAggregator and _otherParameterNames. The mapping view model is created before Init
        /// because InitEditMode reads its SelectedMapping.
        /// </summary>
        public void InitData(InputParameterInput context)
        {
            _context = context;
            _eventAggregator = context.EventAggregator;
            _isNew = context.Action == "add";
            _otherParameterNames = context.OtherParameterNames;
            MappingDataContext = new MappingViewModel(context.MappingInputContract, _uiApplicationFacadeService);
            Init();
        }

        public Action CloseAction { get; set; }
        public bool? DialogResult { get; set; }
        public ImageSource BrandIconSource { get; set; }

        bool _ShowDataTypeDropdownList;
        /// <summary>
        /// Set to true only in function parameter mode, where a data type must be chosen.
        /// </summary>
        public bool ShowDataTypeDropdownList
        {
            get { return _ShowDataTypeDropdownList; }
            set { SetProperty(ref _ShowDataTypeDropdownList, value); }
        }

        List<DataType> _dataTypes;
        public List<DataType> DataTypes
        {
            get { return _dataTypes; }
            set { SetProperty(ref _dataTypes, value); }
        }

        DataType? _selectedDataType;
        public DataType? SelectedDataType
        {
            get { return _selectedDataType; }
            set { SetProperty(ref _selectedDataType, value); }
        }

        string _name;
        public string Name
        {
            get { return _name; }
            set
            {
                // Re-queries SaveCommand after each name change.
                SetProperty(ref _name, value);
                SaveCommand.RaiseCanExecuteChanged();
            }
        }

        public bool IsAutoCalculateNameOn
        {
            get { return _isAutoCalculateNameOn; }
            set
            {
                // SetProperty returns false when the value is unchanged, so setting the same value
                // again does not regenerate the name. Turning the option off leaves the current
                // name as it is.
                if (SetProperty(ref _isAutoCalculateNameOn, value))
                {
                    if (value && MappingDataContext?.SelectedMapping != null)
                    {
                        GenerateParameterName();
                    }
                }
            }
        }

        MappingViewModel _mappingDataContext;
        public MappingViewModel MappingDataContext
        {
            get { return _mappingDataContext; }
            set { SetProperty(ref _mappingDataContext, value); }
        }

        /// <summary>
        /// Id of the function parameter being edited; it is reused on save. Reset sets it to null.
        /// </summary>
        public string CurrentParameterId { get; set; }

        string _headerResource;
        public string HeaderResource
        {
            get { return _headerResource; }
            set { SetProperty(ref _headerResource, value); }
        }

        string _nameResource;
        public string NameResource
        {
            get { return _nameResource; }
            set { SetProperty(ref _nameResource, value); }
        }

        string _autoNameResource;
        public string AutoNameResource
        {
            get { return _autoNameResource; }
            set { SetProperty(ref _autoNameResource, value); }
        }

        string _dataTypeResource;
        public string DataTypeResource
        {
            get { return _dataTypeResource; }
            set { SetProperty(ref _dataTypeResource, value); }
        }

        string _saveResource;
        public string SaveResource
        {
            get { return _saveResource; }
            set { SetProperty(ref _saveResource, value); }
        }

        string _saveAndNewResource;
        public string SaveAndNewResource
        {
            get { return _saveAndNewResource; }
            set { SetProperty(ref _saveAndNewResource, value); }
        }

        string _cancelResource;
        public string CancelResource
        {
            get { return _cancelResource; }
            set { SetProperty(ref _cancelResource, value); }
        }

        #region Private Methods
        private void Init()
        {
            // In function mode a new parameter defaults to the first entry, String. An edited
            // parameter takes its type from the loaded parameter in InitEditMode.
            if (_context.Mode == ModeLeapFunctionParameter)
            {
                ShowDataTypeDropdownList = true;
                DataTypes = new List<DataType>()
                {
                    DataType.String,
                    DataType.Number,
                    DataType.Boolean,
                    DataType.Array,
                    DataType.Image
                };

                if (_context.Parameter == null)
                {
                    SelectedDataType = DataTypes[0];
                }
            }
            else
            {
                ShowDataTypeDropdownList = false;
            }

            if (_context.Parameter != null)
            {
                // Passing it as dynamic lets either parameter type reach InitEditMode. The members
                // it reads are bound at run time, so a missing member fails only when the code
                // runs.
                dynamic parameterDynamicType = _context.Parameter;
                InitEditMode(parameterDynamicType);
            }

            SetLocalisationResources();
        }

        private void SetLocalisationResources()
        {
            HeaderResource = LocalisationUtils.GetResource("inputParameterWindow_Header_Label");
            NameResource = LocalisationUtils.GetResource("inputParameterWindow_Name_Label");
            AutoNameResource = LocalisationUtils.GetResource("inputParameterWindow_AutoName_Label");
            DataTypeResource = LocalisationUtils.GetResource("inputParameterWindow_DataType_Label");
            SaveResource = LocalisationUtils.GetResource("inputParameterWindow_SaveButton_Label");
            SaveAndNewResource = LocalisationUtils.GetResource("inputParameterWindow_SaveAndNewButton_Label");
            CancelResource = LocalisationUtils.GetResource("inputParameterWindow_CancelButton_Label");
        }

        /// <summary>
        /// A function parameter supplies Id, Name and DataType. A prompt parameter supplies only
        /// ParameterName.
        /// </summary>
        private void InitEditMode(dynamic param)
        {
            if (_context.Mode == ModeLeapFunctionParameter)
            {
                CurrentParameterId = param.Id;
                Name = param.Name;
                SelectedDataType = param.DataType;
            }
            else
            {
                Name = param.ParameterName;
            }

            //If the parameter name is not the same as auto generated uniqueparametername. Move to Manual
            if (this.Name != null && !this.Name.Equals(ParameterNaming.Generate(this.MappingDataContext.SelectedMapping?.DisplayName)))
            {
                this.IsAutoCalculateNameOn = false;
            }

            SaveCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Returns true only when validation passes and the update has been published. On failure
        /// it shows the collected messages and returns false, and nothing is published or recorded.
        /// </summary>
        private bool Save(bool closeWindow)
        {
            string validationResult = Validate();

            if (string.IsNullOrWhiteSpace(validationResult))
            {
                dynamic param;
                if (_context.Mode == ModeLeapFunctionParameter)
                {
                    param = new LeapFunctionParameter
                    {
                        DefaultValue = MappingDataContext.SelectedMapping,
                        Name = Name,
                        DataType = SelectedDataType.Value,
                        Id = _isNew ? Guid.NewGuid().ToString() : CurrentParameterId
                    };

                    // A null mapping value is replaced with an empty string before the parameter
                    // is published.
                    param.DefaultValue.Value = param.DefaultValue.Value ?? string.Empty;

                    //The image mapping type can only have a Image Data type
                    if (MappingDataContext.SelectedMapping.DataType.ToLower() == "image")
                    {
                        param.DataType = DataType.Image;
                    }
                }
                else
                {
                    param = new LeapAskPromptParameter
                    {
                        ParameterName = Name,
                        MappingValue = MappingDataContext.SelectedMapping
                    };
                }
                // The event is published first, then the name list is updated, then the window
                // closes if asked to.
                SendUpdateToCaller(param);
                UpdateParameterNames(Name);
                if (closeWindow)
                {
                    DialogResult = true;
                    CloseAction();
                }
                return true;
            }
            else
            {
                var customMessageBox = new CustomMessageBoxInput()
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_ValidationError_Title"),
                    Message = validationResult,
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Error
                };

                CustomMessageBoxWindow.ShowCustomMessageBox(customMessageBox);
                return false;
            }
        }

        /// <summary>
        /// For an edit, a changed name replaces the old one; an unchanged name leaves the list as
        /// it is. Remove does nothing if the old name is absent. A new parameter's name is
        /// appended, so a second Save and New with the same name fails validation.
        /// </summary>
        private void UpdateParameterNames(String newParameterName)
        {
            if (!_isNew)
            {
                string oldParameterName = GetOldParameterName();
                if (oldParameterName != newParameterName)
                {
                    _otherParameterNames.Remove(oldParameterName);
                    _otherParameterNames.Add(newParameterName);
                }
            }
            else
            {
                _otherParameterNames.Add(newParameterName);
            }
        }

        private string GetOldParameterName()
        {
            // Reads the name from the parameter passed in the context, cast according to the mode.
            return (_context.Mode == ModeLeapFunctionParameter) ? ((LeapFunctionParameter)_context.Parameter).Name : ((LeapAskPromptParameter)_context.Parameter).ParameterName;
        }

        private void SendUpdateToCaller(dynamic param)
        {
            // The ShowHidden setting is published before the parameter event. One of four events
            // is then chosen by the parameter's run-time type and by _isNew.
            PublishShowHiddenSetting();
            if (param is LeapFunctionParameter)
            {

                if (_isNew)
                {
                    _eventAggregator.GetEvent<CalculationParameterAddedEvent>().Publish((LeapFunctionParameter)param);
                }
                else
                {
                    _eventAggregator.GetEvent<CalculationParameterUpdatedEvent>().Publish((LeapFunctionParameter)param);
                }
            }
            else if (param is LeapAskPromptParameter)
            {

                if (_isNew)
                {
                    _eventAggregator.GetEvent<QuestionPromptParameterAddedEvent>().Publish((LeapAskPromptParameter)param);
                }
                else
                {
                    _eventAggregator.GetEvent<QuestionPromptParameterUpdatedEvent>().Publish((LeapAskPromptParameter)param);
                }
            }
        }

        /// <summary>
        /// Keeps the dialog open. Only a successful save clears the form; after a failed one the
        /// entered values remain for correction.
        /// </summary>
        private void ExecuteSaveAndNewCommand()
        {
            if (Save(false))
            {
                Reset();
            }

        }
        /// <summary>
        /// After Reset the next save is treated as an add. The selected mapping and the auto-name
        /// option are left unchanged; only the name, Id, field format and data type are reset.
        /// </summary>
        private void Reset()
        {
            _isNew = true;
            CurrentParameterId = null;
            Name = string.Empty;

            MappingDataContext.SelectedFormat = new ElriZa.Content.SelriTixter.FieldFormat();
            if (_context.Mode == ModeLeapFunctionParameter)
            {
                SelectedDataType = DataTypes[0];
            }
        }
        private void ExecuteSaveCommand()
        {
            Save(true);
        }

        /// <summary>
        /// Returns an empty string when valid; otherwise the messages are joined by newlines.
        /// Example: with no mapping and a blank name, both messages are returned on two lines. The
        /// duplicate check runs only for a non-blank name and uses List.Contains, which is
        /// case-sensitive for strings.
        /// </summary>
        private string Validate()
        {
            string result = string.Empty;
            if (MappingDataContext?.SelectedMapping == null)
            {
                result += LocalisationUtils.GetResource("customMessageBox_SelectMapping_Message");
            }

            if (string.IsNullOrWhiteSpace(Name))
            {
                if (!string.IsNullOrWhiteSpace(result))
                {
                    result += Environment.NewLine;
                }
                result += LocalisationUtils.GetResource("customMessageBox_NameValidation_Message");
            }
            else if (_otherParameterNames.Contains(Name))
            {
                if (!string.IsNullOrWhiteSpace(result))
                {
                    result += Environment.NewLine;
                }
                result += string.Format(LocalisationUtils.GetResource("customMessageBox_NameExists_Message"), Name);
            }
            return result;
        }

        private void ExecuteCancelCommand()
        {
            // The ShowHidden setting is published even on cancel. DialogResult false tells the
            // opener that nothing was saved.
            PublishShowHiddenSetting();
            DialogResult = false;
            CloseAction();
        }

        private void ExecuteMappingSelectionChangedCommand()
        {
            if (MappingDataContext.SelectedMapping != null)
            {
                GenerateParameterName();
            }
            else
            {
                if (IsAutoCalculateNameOn)
                {
                    this.Name = String.Empty;
                }
            }
            this.SaveCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Callers call this only when SelectedMapping is non-null. With auto naming on, the name
        /// comes from the mapping's display name, made unique against the other names.
        /// </summary>
        private void GenerateParameterName()
        {
            if (IsAutoCalculateNameOn)
            {
                this.Name = ParameterNaming.GenerateUniqueName(MappingDataContext.SelectedMapping.DisplayName, this._otherParameterNames);
            }
            else
            {
                // In manual mode the typed name is kept only while the mapping equals the
                // context's original selected value and the name equals the loaded parameter's
                // name. Otherwise it is cleared, so the user must enter a new one.
                if (!MappingDataContext.SelectedMapping.Equals(_context.MappingInputContract.SelectedLeapValue) || !this.Name.Equals(this.GetOldParameterName()))
                {
                    this.Name = String.Empty;
                }
            }
        }

        private string GetDataType(DataType leapDataType)
        {
            // Converts the data type enum to its lowercase string form. Any value not listed falls
            // back to "string".
            switch (leapDataType)
            {
                case DataType.String:
                    return "string";
                case DataType.Number:
                    return "number";
                case DataType.Boolean:
                    return "boolean";
                case DataType.Array:
                    return "array";
                case DataType.Image:
                    return "image";
                default:
                    return "string";
            }
        }


        private MappingType GetSelectedMappingType(string mappingType)
        {
            // Matches exact display labels. Any other text, including null, gives UserDefined.
            switch (mappingType)
            {
                case "Field":
                    return MappingType.Field;
                case "Question":
                    return MappingType.Question;
                case "Calculation":
                    return MappingType.Calculation;
                case "Word App Template":
                    return MappingType.WordApp;
                default:
                    return MappingType.UserDefined;
            }
        }
        private void PublishShowHiddenSetting()
        {
            // The setting is published only when the path child view model exists and its
            // ShowHidden value is not null. The value is passed as an object.
            if (this.MappingDataContext.JSPathsUserControlDataContext != null && this.MappingDataContext.JSPathsUserControlDataContext?.ShowHidden != null)
            {
                _eventAggregator.GetEvent<ShowHiddenSettingUpdatedEvent>().Publish(this.MappingDataContext.JSPathsUserControlDataContext.ShowHidden);
            }
        }
        #endregion
    }

    //Share ShowHidden Setting between JSPath UI control and InputParameterWindowViewModel via a Prism Event
    public class ShowHiddenSettingUpdatedEvent : PubSubEvent<object> { }
}
