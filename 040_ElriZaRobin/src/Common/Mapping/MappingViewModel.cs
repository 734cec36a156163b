namespace ElriZa.Robin.Common.Mapping
{
    using ElriZa.Content;
    using ElriZa.Content.Contracts.Models;
    using ElriZa.Content.SelriTixter;
    using ElriZa.Content.Models;
    using ElriZa.Robin.Common.JSPaths;
    using ElriZa.Robin.Common.Localisation;
    using ElriZa.Robin.FormatFields;
    using ElriZa.Robin.Utility;
    using ElriZa.Services;
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Contracts.Enums;
    using ElriZa.Services.Contracts.Models;
    using ElriZa.Services.DI;
    using System;
    using System.Linq;
    using Prism.Commands;
    using Prism.Mvvm;
    using System.Collections.Generic;
    using Robin.Facade;
    using ElriZa.Templates.AppData;

    /// <summary>
    /// Correlate to the Mapping View in XD, this holds majority of the logic and data calls to run both LEAP Ask, Calculations and JSP
    /// </summary>
    public partial class MappingViewModel : BindableBase
    {
        private IUIApplicationFacadeService _uiApplicationFacadeService;
        private ILeapAskService _leapAskService;
        private ILeapFunctionService _leapFunctionService;
        private IWordAppTemplateDataService _wordAppTemplateDataService;
        private DataType? _currentFilteredDataType;
        private List<BindingSource> _bindingSources;
        private BindingSource _selectedBindingSource;
        private FieldFormat _selectedFormat;
        private string _matterId;
        private JSPathsUserControlViewModel _jsPathsUserControlDataContext;
        private IList<LeapAsk> _allQuestions;
        private IList<LeapAsk> _questions;
        private LeapAsk _selectedQuestion;
        private IList<LeapFunction> _allCalculations;
        private IList<LeapFunction> _calculations;
        private LeapFunction _selectedCalculation;
        private List<WordAppTemplate> _allWordAppTemplates;
        private List<WordAppTemplate> _wordAppTemplates;
        private ElriZa.Services.Contracts.Models.WordAppTemplate _selectedWordAppTemplate;
        private bool _selectedFormatEnabled;
        private string _sourceResource;
        private string _formatResource;
        private string _setFormatResource;

        //Public command properties
        public DelegateCommand SelectFormatCommand { get; private set; }
        public DelegateCommand FieldSelectionChangedCommand { get; private set; }
        public DelegateCommand BindingSourceChangedCommand { get; private set; }
        public DelegateCommand SelectedMappingChangedCommand { get; private set; }


        /// <summary>
        /// Constructor
        /// </summary>
        public MappingViewModel(IMappingInputContract mappingInputContract, IUIApplicationFacadeService uiApplicationFacadeService)
        {
            // Services are resolved through the locator rather than injected, so a missing
            // registration fails here at construction time, not at the call site.
            this._uiApplicationFacadeService = uiApplicationFacadeService;
            this._documentDataServicesFactory = ServiceLocator.Resolve<IDocumentDataServicesFactory>();
            this._wordAppTemplateDataService = ServiceLocator.Resolve<IWordAppTemplateDataService>();
            this.MappingInputContract = mappingInputContract;
            // The ask and function services are bound to this document's Word document;
            // CurrentDocument must be set on the contract before this view model is built.
            this._leapAskService = this._documentDataServicesFactory.GetILeapAskServiceInstance(this.MappingInputContract.CurrentDocument.WordDocument);
            this._leapFunctionService = this._documentDataServicesFactory.GetILeapFunctionServiceInstance(this.MappingInputContract.CurrentDocument.WordDocument);
            this.FieldSelectionChangedCommand = new DelegateCommand(ExecuteFieldSelectionChangedCommand);
            this.SelectFormatCommand = new DelegateCommand(ExecuteSelectFormatCommand);
            this.BindingSourceChangedCommand = new DelegateCommand(ExecuteBindingSourceChangedCommand);
            this.SelectedMappingChangedCommand = new DelegateCommand(ExecuteSelectedMappingChangedCommand);

            // Init runs after the commands exist, because it calls
            // ExecuteBindingSourceChangedCommand directly.
            Init();
        }

        /// <summary>
        /// Contract with dependencies required for this view
        /// </summary>
        public IMappingInputContract MappingInputContract { get; set; }

        /// <summary>
        ///     Called from outside this class to update the Current Filtering Data Type when user changes tabs to other mapping views (LEAP Ask, Calcs, JSPaths)
        /// </summary>
        public void UpdateTypeFilter(DataType? SelectedDataType)
        {
            // A null type turns filtering off, but lists that were already filtered stay as they
            // are until they are reloaded.
            _currentFilteredDataType = SelectedDataType;
            ApplyTypeFilter();
        }

        /// <summary>
        ///     Called initially and from switching tabs, this filters the Current view list depending on the SelectedBindingSource
        ///     Datatype.
        /// </summary>
        public void ApplyTypeFilter()
        {
            // With no data type, the lists keep whatever the loaders set, including the
            // excluded-mapping filter.
            if (_currentFilteredDataType != null)
            {
                switch (this.SelectedBindingSource)
                {
                    case BindingSource.LEAPJsPath:
                        JSPathsUserControlDataContext.ApplyTypeFilter(_currentFilteredDataType.Value.GetDescription().ToLower());
                        break;
                    case BindingSource.LEAPAsk:
                        // This filters from _allQuestions and removes the ask in
                        // MappingToExcludeFromList again, as LoadAsks does; it also needs
                        // LoadAsks to have run first, or _allQuestions is null.
                        Questions = _allQuestions.Where(q => !(this.MappingInputContract.MappingTypeToExclude == MappingType.LEAPAsk
                                && this.MappingInputContract.MappingToExcludeFromList is LeapAsk askToExclude && q.Id == askToExclude.Id)
                            && GetAllowableUITypesFromDataType(_currentFilteredDataType.Value).Contains(q.UIType)).ToList();
                        break;
                    case BindingSource.LEAPFunction:
                        // This also starts again from the full unhidden list, so the exclusion
                        // made in LoadCalculations is applied again here.
                        var allowedCalcs = _allCalculations.Where(c => !(this.MappingInputContract.MappingTypeToExclude == MappingType.LEAPFunction
                                && this.MappingInputContract.MappingToExcludeFromList is LeapFunction calculationToRemove && c.Id == calculationToRemove.Id)
                            && c.ReturnDataType == _currentFilteredDataType.Value);

                        // Filter according to Calculations Mode 
                        // Use case - Square On and Return should not be allowed in Document Statement
                        if (MappingInputContract.CalculationsModeFilter != LeapFunctionModes.None)
                        {
                            // Mode None means no mode restriction; any other mode keeps only the
                            // calculations whose Mode equals it.
                            allowedCalcs = allowedCalcs.Where(a => a.Mode == MappingInputContract.CalculationsModeFilter);
                        }
                        Calculations = allowedCalcs.ToList();
                        break;

                    case BindingSource.LEAPTemplateData:
                        // Both sides are lowercased, so the type names match whatever their case.
                        WordAppTemplates = _allWordAppTemplates.Where(t => t.TemplateFieldDataType.ToLower() == _currentFilteredDataType.GetDescription().ToLower()).ToList();
                        break;
                }
            }
        }

        /// <summary>
        ///     A list of all possible BindingSources.
        ///     Override with the MappingWindowInput to only include whatever binding sources are wanted. eg. just LEAPFunction
        /// </summary>
        public List<BindingSource> BindingSources
        {
            get => _bindingSources;
            set => SetProperty(ref _bindingSources, value);
        }

        /// <summary>
        ///     Changing this determines what Binding Source control is shown on UI, beneath Source header.
        /// </summary>
        public BindingSource SelectedBindingSource
        {
            get => _selectedBindingSource;
            set => SetProperty(ref _selectedBindingSource, value);
        }

        /// <summary>
        /// Changing this triggers updates to other vms and mapping contracts
        /// </summary>
        public FieldFormat SelectedFormat
        {
            get => _selectedFormat;

            set
            {
                // SetProperty runs before the mapping is updated, so listeners see the new format
                // before SelectedMapping.Format changes.
                SetProperty(ref _selectedFormat, value);

                if (SelectedMapping != null)
                {
                    // Clearing the format to null throws here when a mapping exists, because
                    // formatString is read without a null check.
                    SelectedMapping.Format = _selectedFormat.formatString;
                }
            }
        }

        /// <summary>
        /// MatterID context
        /// </summary>
        public string MatterId
        {
            get => _matterId;
            set => SetProperty(ref _matterId, value);
        }

        /// <summary>
        /// Controls the content of the with the JSPaths user control.
        /// </summary>
        public JSPathsUserControlViewModel JSPathsUserControlDataContext
        {
            get => _jsPathsUserControlDataContext;
            set => SetProperty(ref _jsPathsUserControlDataContext, value);
        }

        /// <summary>
        /// Collection of all Questions loaded from LA, usually restricted by the AllowedDatatype in the MappingInputContract
        /// </summary>
        public IList<LeapAsk> Questions
        {
            get => _questions;
            set => SetProperty(ref _questions, value);
        }

        /// <summary>
        /// Currently selected question from Questions drop
        /// </summary>
        public LeapAsk SelectedQuestion
        {
            get => _selectedQuestion;
            set => SetProperty(ref _selectedQuestion, value);
        }

        /// <summary>
        /// Collection of all Calculations (Function) loaded from LA, usually restricted by the AllowedDatatype in the MappingInputContract
        /// </summary>
        public IList<LeapFunction> Calculations
        {
            get => _calculations;
            set => SetProperty(ref _calculations, value);
        }

        /// <summary>
        /// Currently selected calculation from Calculations drop
        /// </summary>
        public LeapFunction SelectedCalculation
        {
            get => _selectedCalculation;
            set => SetProperty(ref _selectedCalculation, value);
        }

        /// <summary>
        /// Collection of all WordApp Templates currently loaded in the matter
        /// </summary>
        public List<WordAppTemplate> WordAppTemplates
        {
            get => _wordAppTemplates;
            set => SetProperty(ref _wordAppTemplates, value);
        }

        /// <summary>
        /// Currently selected WordApp template from WordApp drop
        /// </summary>
        public WordAppTemplate SelectedWordAppTemplate
        {
            get => _selectedWordAppTemplate;
            set => SetProperty(ref _selectedWordAppTemplate, value);
        }

        /// <summary>
        /// Controls toggles on Format controls in UI, enabled = true, or disabled in case of binary / multi-select questions
        /// </summary>
        public bool SelectedFormatEnabled
        {
            get => _selectedFormatEnabled;
            set => SetProperty(ref _selectedFormatEnabled, value);
        }

        /// <summary>
        /// Returns the final mapping value back to some interested party
        /// </summary>
        public LeapValue SelectedMapping { get; private set; }

        /// <summary>
        /// Determines what filtering data type should be applied.
        /// eg. this.MappingInputContract.RestrictDataType -> applies the Restriction that only Strings should be included in all controls.
        /// </summary>
        public string FilterByDataType { get; set; }

        public string SourceResource
        {
            get => _sourceResource;
            set => SetProperty(ref _sourceResource, value);
        }

        public string FormatResource
        {
            get => _formatResource;
            set => SetProperty(ref _formatResource, value);
        }

        public string SetFormatResource
        {
            get => _setFormatResource;
            set => SetProperty(ref _setFormatResource, value);
        }

        /// <summary>
        /// Initial method run in mappingVM constructor
        /// </summary>
        private void Init()
        {
            // A null AllowedBindingSources means every source is offered; an empty list makes
            // BindingSources[0] below throw.
            BindingSources = this.MappingInputContract.AllowedBindingSources ?? BindingSourceUtil.GetAllBindingSources();
            
            // The type filter only comes from the contract when RestrictDataType is set; otherwise
            // it stays null until UpdateTypeFilter is called.
            if (this.MappingInputContract.RestrictDataType)
            {
                _currentFilteredDataType = this.MappingInputContract.AllowedDataType;
            }

            // A SelectedLeapValue whose Mapping is null is handled as a new mapping, not an edit.
            if (this.MappingInputContract.SelectedLeapValue?.Mapping != null)
            {
                // LeapValue is passed from Mapping output
                InitEditMode(this.MappingInputContract.SelectedLeapValue);
            }
            else
            {
                // No editValue, just loading Asks and Calculations with isHidden false. If JsPaths by default then load JSP instance directly.
                SelectedBindingSource = BindingSources[0];
                // Calling the handler by hand loads the first source's list and selects its first
                // item, because the UI command does not fire on the first assignment.
                ExecuteBindingSourceChangedCommand();
            }
            SetLocalisationResources();
        }

        private void SetLocalisationResources()
        {
            SourceResource = LocalisationUtils.GetResource("mappingUserControl_Source_Label");
            FormatResource = LocalisationUtils.GetResource("mappingUserControl_Format_Label");
            SetFormatResource = LocalisationUtils.GetResource("mappingUserControl_SetFormatButton_Label");
        }

        /// <summary>
        /// When editting pre-saved mappings, load the data with previously defined source and format display name, needs loading of allowed datatype only.
        /// </summary>
        private void InitEditMode(LeapValue mapping)
        {
            // Parse format string mapping to extract format string and param
            SelectedFormat = GetFieldFormat(mapping.Format);
            // The edit value is kept as it came in; it is rebuilt only when a selection command
            // fires.
            this.SelectedMapping = mapping;

            switch (mapping.MappingType)
            {
                case MappingType.LEAPJSPath:
                    SelectedBindingSource = BindingSource.LEAPJsPath;

                    // LoadFields is called with the mapping so the JSPaths control can preselect
                    // it; ApplyTypeFilter at the end of this method then filters its list.
                    LoadFields(mapping); //This also passes mapping into JSPaths usercontrol so no extra loading required
                    break;

                case MappingType.LEAPAsk:
                    SelectedBindingSource = BindingSource.LEAPAsk;

                    LoadAsks();
                    // If no question with that id is left after loading and exclusion, the
                    // selection is null and the saved mapping stays unchanged.
                    SelectedQuestion = Questions.Where(q => q.Id == mapping.Mapping).FirstOrDefault();
                    break;

                case MappingType.LEAPFunction:
                    SelectedBindingSource = BindingSource.LEAPFunction;

                    LoadCalculations();
                    SelectedCalculation = Calculations.Where(c => c.Id == mapping.Mapping).FirstOrDefault();
                    break;
                case MappingType.LEAPWordAppData:
                    SelectedBindingSource = BindingSource.LEAPTemplateData;

                    LoadWordAppTemplates();
                    // Matching is by template XPath and searches grouped children, as
                    // BuildMappingValue stores XPath as the Mapping.
                    SelectedWordAppTemplate = HierarchicalLookup(WordAppTemplates, mapping.Mapping);
                    break;
            }
            // Filtering runs after the selection is restored, so a selected item can end up
            // missing from the filtered list.
            ApplyTypeFilter();
        }

        /// <summary>
        /// Download and prepare Calculations (or Functions)
        /// Allowed widdget calculations based on MappingInputContract.CalculationsModeFilter
        /// </summary>
        private void LoadCalculations()
        {
            // load, then fiter out any isHidden calculations
            _allCalculations = _leapFunctionService.getFunctions();
            // Hidden calculations are removed before both the exclusion and the type filter, so
            // they are never offered.
            _allCalculations = _allCalculations.Where(a => !a.IsHidden).ToList();

            // If mapping is LEAPFunctions, exclude the mapping from the combo box to prevent circular references.
            // Exclude only, not restrict
            if (this.MappingInputContract.MappingTypeToExclude == MappingType.LEAPFunction
                && this.MappingInputContract.MappingToExcludeFromList is LeapFunction calculationToRemove)
            {
                // The excluded function is removed by Id so that a calculation cannot map to
                // itself.
                Calculations = _allCalculations.Where(c => c.Id != calculationToRemove.Id).ToList();
            }
            else
            {
                Calculations = _allCalculations;
            }
        }

        /// <summary>
        /// Load fields (JSPaths) for UI, sets mappingInputContract's ShowHidden attribute to filter out hidden fields in JSP
        /// </summary>
        private void LoadFields(LeapValue mapping = null)
        {
            JSPathsUserControlDataContext = new JSPathsUserControlViewModel(new JSPathUserControlInputContract()
            {
                ContentDevelopmentEnabled = this.MappingInputContract.ContentDevelopmentEnabled,
                Mode = GetInsertFieldsMode(),
                ShowHidden = this.MappingInputContract.ShowHidden,
                UseRenraRiaServices = this.MappingInputContract.CurrentDocument.UseRenraRiaServices,
                DocumentInfo = this.MappingInputContract.CurrentDocument,
                SelectedMapping = mapping
            });
        }

        /// <summary>
        /// Determines which InsertFieldMode to pass, Foldering Setting, Comming from a restricted Datatype or general department.
        /// </summary>
        private InsertFieldsMode GetInsertFieldsMode()
        {
            // Only Date and Number have a matching mode; any other restricted type falls back to
            // Department.
            if (this.MappingInputContract.RestrictDataType)
            {
                switch (this.MappingInputContract.AllowedDataType)
                {
                    case DataType.Date:
                        return InsertFieldsMode.Date;
                    case DataType.Number:
                        return InsertFieldsMode.Number;
                }
            }
            return InsertFieldsMode.Department;
        }

        /// <summary>
        /// Downloads and filters questions (LeapAsk)
        /// </summary>
        private void LoadAsks()
        {
            this._allQuestions = this._leapAskService.GetAsks();

            // If mapping is LEAPAsk, exclude the mapping from the combo box to prevent circular references.
            // Excludes only, not restricts
            if (this.MappingInputContract.MappingTypeToExclude == MappingType.LEAPAsk
                && this.MappingInputContract.MappingToExcludeFromList is LeapAsk askToExclude)
            {
                // The excluded ask is removed by Id to stop a question from referring to itself.
                this.Questions = this._allQuestions.Where(q => q.Id != askToExclude.Id).ToList();
            }
            else
            {
                this.Questions = this._allQuestions;
            }
        }

        /// <summary>
        /// Load custom Word App Templates
        /// </summary>
        private void LoadWordAppTemplates()
        {
            // A null result becomes an empty list, so the later filters and the lookup never see
            // null.
            _allWordAppTemplates = _wordAppTemplateDataService.GetWordAppTemplates(MappingInputContract.CurrentDocument) ?? new List<WordAppTemplate>();
            WordAppTemplates = _allWordAppTemplates;
        }

        /// <summary>
        /// Converts fieldformat mappings like |*d*| to EnumType::none
        /// </summary>
        private FieldFormat GetFieldFormat(string formatString)
        {
            FieldFormat fieldFormat = null;
            // A null or empty format string gives a null format, meaning no format is applied.
            if (!string.IsNullOrEmpty(formatString))
            {
                // The region is uppercased before the format service is created;
                // CurrentDocument.Region must not be null.
                fieldFormat = new SelriTixService(MappingInputContract.CurrentDocument.Region.ToUpper(), MappingInputContract.CurrentDocument.CurrencyCode).GetFieldFormatsByFormatString(formatString);
            }
            return fieldFormat;
        }

        /// <summary>
        /// Build the LeapValue Mapping output and stores it into SelectedMapping, to be read by subscribing views
        /// </summary>
        private LeapValue BuildMappingValue(BindingSource selectedSource)
        {
            switch (selectedSource)
            {
                case BindingSource.LEAPJsPath:
                    // The JSPaths mapping is changed in place, so the child control's
                    // SelectedMapping takes on the format as well.
                    if (JSPathsUserControlDataContext?.SelectedMapping != null)
                    {
                        JSPathsUserControlDataContext.SelectedMapping.Format = SelectedFormat?.formatString;
                    }
                    return JSPathsUserControlDataContext?.SelectedMapping;

                case BindingSource.LEAPAsk:
                    if (SelectedQuestion != null)
                    {
                        return new LeapValue()
                        {
                            MappingType = MappingType.LEAPAsk,
                            DisplayName = SelectedQuestion.Name,
                            Mapping = SelectedQuestion.Id,
                            Format = SelectedFormat?.formatString,
                            FieldId = SelectedQuestion.Id,
                            DataType = InferQuestionDataTypeByUIControl(SelectedQuestion.UIType)
                        };
                    }
                    
                    return null;
                    
                case BindingSource.LEAPFunction:
                    if (SelectedCalculation != null)
                    {
                        return new LeapValue()
                        {
                            MappingType = MappingType.LEAPFunction,
                            DisplayName = SelectedCalculation.Name,
                            Mapping = SelectedCalculation.Id,
                            DataType = SelectedCalculation.ReturnDataType.GetDescription(),
                            Format = SelectedFormat?.formatString,
                            FieldId = SelectedCalculation.Id
                        };
                    }

                    return null;

                case BindingSource.LEAPTemplateData:
                    if (SelectedWordAppTemplate != null)
                    {
                        return new LeapValue()
                        {
                            MappingType = MappingType.LEAPWordAppData,
                            DisplayName = SelectedWordAppTemplate.DisplayName,
                            Mapping = SelectedWordAppTemplate.XPath,
                            DataType = SelectedWordAppTemplate.TemplateFieldDataType,
                            Format = SelectedFormat?.formatString,
                            FieldId = SelectedWordAppTemplate.Id
                        };
                    }
                    
                    return null;
                    
                // Any unrecognised source gives a placeholder Default mapping, never null.
                default:
                    return new LeapValue()
                    {
                        DisplayName = LocalisationUtils.GetResource("mappingWindow_SelectedSourceDefaultMapping_DisplayValue"),
                        Mapping = string.Empty,
                        Format = string.Empty,
                        MappingType = MappingType.Default
                    };
            }
        }


        /// <summary>
        /// Opens the format dialog with current selected format (if any). Overrides SelectedFormat with. If found, extracts references for params and format.
        /// </summary>
        private void ExecuteSelectFormatCommand()
        {
            FormatFieldsOutput formatFieldsOutput = _uiApplicationFacadeService.FormatFieldsDialog(new FormatFieldsInput()
            {
                FormatString = SelectedFormat?.formatString,
            });

            if (formatFieldsOutput != null)
            {
                // A non-null result with a null SelectedFormat makes the following formatString
                // read throw.
                SelectedFormat = formatFieldsOutput.SelectedFormat;

                if (SelectedMapping != null)
                {
                    SelectedMapping.Format = SelectedFormat.formatString;
                }
            }
        }

        /// <summary>
        /// Updates the mapping output with the currently selected values in the UI
        /// </summary>
        private void ExecuteFieldSelectionChangedCommand()
        {
            SelectedMapping = BuildMappingValue(SelectedBindingSource);
            ToggleSetFormatAvailability();
        }

        /// <summary>
        /// Resets the mapping output, and loads specific lists for each tab selected
        /// </summary>
        private void ExecuteBindingSourceChangedCommand()
        {
            switch (SelectedBindingSource)
            {
                case BindingSource.LEAPJsPath:
                    // Each source list is loaded once; later tab switches reuse the loaded,
                    // filtered list.
                    if (JSPathsUserControlDataContext == null)
                    {
                        LoadFields();
                        ApplyTypeFilter();
                    }
                    break;

                case BindingSource.LEAPAsk:
                    if (Questions == null)
                    {
                        LoadAsks();
                        ApplyTypeFilter();
                    }

                    // Switching tabs always reselects the first item, which replaces any earlier
                    // choice on that tab.
                    if (Questions?.Count > 0)
                    {
                        SelectedQuestion = Questions[0];
                    }
                    break;

                case BindingSource.LEAPFunction:
                    if (Calculations == null)
                    {
                        LoadCalculations();
                        ApplyTypeFilter();
                    }

                    if (Calculations?.Count > 0)
                    {
                        SelectedCalculation = Calculations[0];
                    }
                    break;
                case BindingSource.LEAPTemplateData:
                    if (WordAppTemplates == null)
                    {
                        LoadWordAppTemplates();
                        ApplyTypeFilter();
                    }

                    if (WordAppTemplates?.Count > 0)
                    {
                        SelectedWordAppTemplate = WordAppTemplates[0];
                    }
                    break;
            }
            // The mapping is rebuilt here but the format toggle is not, so SelectedFormatEnabled
            // keeps its previous value after a tab switch.
            SelectedMapping = BuildMappingValue(SelectedBindingSource);
        }

        private void ExecuteSelectedMappingChangedCommand()
        {
            SelectedMapping = BuildMappingValue(SelectedBindingSource);
            ToggleSetFormatAvailability();
        }

        private WordAppTemplate HierarchicalLookup(List<WordAppTemplate> wordAppTemplates, string mapping)
        {
            WordAppTemplate selectedwordAppTemplate = null;
            // This is a depth-first search that returns the first XPath match, checking a template
            // before its grouped children.
            foreach (var wat in wordAppTemplates)
            {
                if (wat.XPath == mapping)
                {
                    selectedwordAppTemplate = wat;
                    break;
                }
                else if (wat.GroupedValues?.Count > 0)
                {
                    selectedwordAppTemplate = HierarchicalLookup(wat.GroupedValues, mapping);
                    if (selectedwordAppTemplate != null)
                    {
                        break;
                    }
                }
            }
            return selectedwordAppTemplate;
        }

        /// <summary>
        /// Disables formatting for fields which do not need them.
        /// eg. field of type array
        /// </summary>
        private void ToggleSetFormatAvailability()
        {
            // When there is no mapping, the enabled flag keeps its previous value.
            if (SelectedMapping != null)
            {
                switch (SelectedBindingSource)
                {
                    case BindingSource.LEAPJsPath:
                    case BindingSource.LEAPFunction:
                        // This throws if the mapping's DataType is null, as it can be for a JSPath
                        // mapping.
                        var datatype = SelectedMapping.DataType.ToLower();
                        SelectedFormatEnabled = datatype != "array" && datatype != "image";
                        break;

                    case BindingSource.LEAPAsk:
                        // Multi-select ask mappings come out as "array" from
                        // InferQuestionDataTypeByUIControl, so this comparison disables
                        // formatting for them.
                        SelectedFormatEnabled = string.Compare(SelectedMapping.DataType, "array", ignoreCase: true) != 0;
                        break;
                    case BindingSource.LEAPTemplateData:
                        // Table-valued template data cannot take a format.
                        SelectedFormatEnabled = SelectedWordAppTemplate.TemplateType != typeof(TableValue);
                        break;
                    default:
                        SelectedFormatEnabled = true;
                        break;
                }
            }
        }


        /// <summary>
        /// Because LEAPAsk's only datatypes are either List or String (from an execution basis), this converts the UI control of LA to a datatype.
        /// </summary>
        private string InferQuestionDataTypeByUIControl(LeapAskUIType uiControlType)
        {
            switch (uiControlType)
            {
                case LeapAskUIType.String:
                case LeapAskUIType.Date:
                case LeapAskUIType.Label:
                // The default case shares this branch, so any unlisted control type is treated as
                // a string.
                default:
                    return "string";

                case LeapAskUIType.Checkboxes:
                case LeapAskUIType.Dropdown:
                    return "array";

                case LeapAskUIType.Boolean:
                    return "boolean";
            }
        }

        /// <summary>
        /// Determines which UI controls are allowed for a given DataType
        /// </summary>
        private List<LeapAskUIType> GetAllowableUITypesFromDataType(DataType dataType)
        {
            List<LeapAskUIType> allowedControlTypes = new List<LeapAskUIType>();
            // Each case lists the LeapAsk control types accepted for that type; String is also the
            // default for any type not listed.
            switch (dataType)
            {
                case DataType.Boolean:
                    allowedControlTypes.AddRange(new List<LeapAskUIType>() { LeapAskUIType.Boolean });
                    break;
                case DataType.Date:
                    allowedControlTypes.Add(LeapAskUIType.Date);
                    break;

                case DataType.Number:
                    allowedControlTypes.AddRange(new List<LeapAskUIType>() { LeapAskUIType.Number });
                    break;

                case DataType.String:
                default:
                    allowedControlTypes.AddRange(new List<LeapAskUIType>() { LeapAskUIType.Number, LeapAskUIType.Date, LeapAskUIType.String, LeapAskUIType.Paragraph, LeapAskUIType.Label });
                    break;
            }
            return allowedControlTypes;
        }
    }
}
