/*
 * View model for one operand of a condition. The operand is either literal text or a field that
 * refers to a parameter of the context's current calculation by id. LoadOperand turns the operand
 * into display state: mode description, text and type icon. The edit-field command opens the
 * helper's parameter editor and, when it returns a parameter, switches the operand to Field and
 * raises OnFieldValueChanged. The set-to-literal command switches the operand back and shows the
 * stored literal again. Edits to the text are written straight into the shared Operand while it is
 * a literal, so the operand object itself carries the result.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Linq;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class OperandUserControlViewModel : BindableBase
    {
        /// <summary>
        /// Supplies the current calculation whose Parameters are searched by id.
        /// </summary>
        IConditionBuilderContext _context;
        /// <summary>
        /// Opens the add-or-edit window for field parameters and returns the chosen parameter, or
        /// null.
        /// </summary>
        LeapFunctionParameterHelper _leapFunctionParameterHelper;

        #region Private Properties

        /// <summary>
        /// The caller's Operand instance, which is changed in place by the commands and by the Text
        /// setter.
        /// </summary>
        ElriZa.Content.Models.Operand _sourceOperand;
        BitmapImage _operandTypeImage;
        string _text;
        string _mode;
        bool _allowFieldOnly;

        string _conditionValueResource;
        string _conditionValueFieldResource;
        string _selectSourceResource;
        string _changeToFieldResource;
        string _editFieldResource;
        string _changeToTextResource;

        #endregion

        #region Commands

        public DelegateCommand EditFieldCommand { get; private set; }
        public DelegateCommand SetToLiteralCommand { get; private set; }

        #endregion

        #region Events

        public delegate void FieldValueChangedEventHandler(LeapFunctionParameter parameter);
        /// <summary>
        /// Starts as an empty lambda, so it can be raised without a null check.
        /// </summary>
        public event FieldValueChangedEventHandler OnFieldValueChanged = (a => { });

        #endregion

        public OperandUserControlViewModel(IConditionBuilderContext context
            , Operand operand
            , bool allowFieldOnly
            , IUIApplicationFacadeService iuiApplicationFacadeService
            , IEventAggregator eventAggregator)
        {
            _context = context;
            _allowFieldOnly = allowFieldOnly;
            _leapFunctionParameterHelper = new LeapFunctionParameterHelper(context, iuiApplicationFacadeService, eventAggregator);
            
            EditFieldCommand = new DelegateCommand(ExecuteEditFieldCommand);
            SetToLiteralCommand = new DelegateCommand(ExecuteSetToLiteralCommand);

            // Labels are loaded first, then the operand is turned into display state.
            SetLocalisationResources();
            LoadOperand(operand);
        }

        private void LoadOperand(Operand operand)
        {
            // Assigned before Text, because the Text setter reads SourceOperand.Type.
            SourceOperand = operand;
            Mode = operand.Type.GetDescription();

            if (operand.Type == OperandTypes.Literal)
            {
                // The setter writes this value back into LiteralValue, which is the same value
                // here.
                Text = operand.LiteralValue;
                OperandTypeImage = GetTypeImage(MappingType.Literal);
            }
            else
            {
                // If no parameter of the current calculation has this id, Text and the image stay
                // unset.
                var leapFunctionParameter = GetParameterById(operand.ParameterId);

                if (leapFunctionParameter != null)
                {
                    Text = leapFunctionParameter.DefaultValue.DisplayName;
                    OperandTypeImage = GetTypeImage(leapFunctionParameter.DefaultValue.MappingType);
                }
            }
        }

        #region Public Properties

        public Operand SourceOperand
        {
            get { return _sourceOperand; }
            set { SetProperty(ref _sourceOperand, value); }
        }

        public BitmapImage OperandTypeImage
        {
            get { return _operandTypeImage; }
            set { SetProperty(ref _operandTypeImage, value); }
        }

        public string Text
        {
            get { return _text; }
            set
            {
                // Writes back only when the text actually changed and the operand is a literal. In
                // Field mode the text is the parameter's display name and must not replace
                // LiteralValue, which set-to-literal later shows again.
                if (SetProperty(ref _text, value)
                    && SourceOperand.Type == OperandTypes.Literal) //Update literal value of operand when changed
                {
                    SourceOperand.LiteralValue = value;
                }
            }
        }

        public string Mode
        {
            get { return _mode; }
            set { SetProperty(ref _mode, value); }
        }

        public bool AllowFieldOnly
        {
            get { return _allowFieldOnly; }
            set { SetProperty(ref _allowFieldOnly, value); }
        }

        public string ConditionValueResource
        {
            get { return _conditionValueResource; }
            set { SetProperty(ref _conditionValueResource, value); }
        }

        public string ConditionValueFieldResource
        {
            get { return _conditionValueFieldResource; }
            set { SetProperty(ref _conditionValueFieldResource, value); }
        }

        public string SelectSourceResource
        {
            get { return _selectSourceResource; }
            set { SetProperty(ref _selectSourceResource, value); }
        }

        public string ChangeToFieldResource
        {
            get { return _changeToFieldResource; }
            set { SetProperty(ref _changeToFieldResource, value); }
        }

        public string EditFieldResource
        {
            get { return _editFieldResource; }
            set { SetProperty(ref _editFieldResource, value); }
        }

        public string ChangeToTextResource
        {
            get { return _changeToTextResource; }
            set { SetProperty(ref _changeToTextResource, value); }
        }

        #endregion

        #region Execute command methods

        private void ExecuteEditFieldCommand()
        {
            var resource = LocalisationUtils.GetResource("operandUserControl_OpenMappingWindowSource_Title");
            // The current ParameterId is passed so an existing field can be edited. A null result
            // leaves the operand and display unchanged.
            var fieldLeapFunctionParameter = _leapFunctionParameterHelper.AddEditParameter(SourceOperand.ParameterId, resource);
            if (fieldLeapFunctionParameter != null)
            {
                // Type changes before Text, so the Text setter sees Field and keeps LiteralValue.
                // For example, with literal "42" and a chosen parameter named Age, Text becomes
                // "Age" while LiteralValue stays "42".
                SourceOperand.Type = OperandTypes.Field;
                SourceOperand.ParameterId = fieldLeapFunctionParameter.Id;

                Mode = SourceOperand.Type.GetDescription();
                Text = fieldLeapFunctionParameter.DefaultValue.DisplayName;
                OperandTypeImage = GetTypeImage(fieldLeapFunctionParameter.DefaultValue.MappingType);
                // Lets the owner react to the newly chosen parameter, for example to store it.
                OnFieldValueChanged(fieldLeapFunctionParameter);
            }
        }

        private void ExecuteSetToLiteralCommand()
        {
            // ParameterId is kept, and Text is set after Type becomes Literal, so the setter
            // writes the same LiteralValue back. Following the earlier example, Text returns to
            // "42".
            SourceOperand.Type = OperandTypes.Literal;
            Mode = SourceOperand.Type.GetDescription();

            Text = SourceOperand.LiteralValue;
            OperandTypeImage = GetTypeImage(MappingType.Literal);
        }

        #endregion

        private LeapFunctionParameter GetParameterById(string parameterId)
        {
            // Returns null when no parameter has the given id.
            return _context.CurrentCalculation.Parameters.FirstOrDefault(a => a.Id == parameterId);
        }

        private BitmapImage GetTypeImage(string parameterId)
        {
            // Uses the parameter's mapping type only when an id is given and the operand is a
            // Field, and the literal icon otherwise.
            var mappingType =
                !string.IsNullOrWhiteSpace(parameterId) && SourceOperand.Type.Equals(OperandTypes.Field)
                    ? GetParameterById(parameterId).DefaultValue.MappingType
                    : MappingType.Literal;

            return GetTypeImage(mappingType);
        }

        private BitmapImage GetTypeImage(MappingType mappingType)
        {
            // Pack URI into the ElriZa.Robin assembly's OperandTypes resources. For example,
            // Question gives .../OperandTypes/question.png.
            var imageUrl = @"pack://application:,,,/ElriZa.Robin;component/Resources/OperandTypes/";
            string imageName = null;

            switch (mappingType)
            {
                case MappingType.Literal:
                    imageName = @"staticText.png";
                    break;
                case MappingType.Field:
                    imageName = @"field.png";
                    break;
                case MappingType.Question:
                    imageName = @"question.png";
                    break;
                case MappingType.Calculation:
                    imageName = @"calculation.png";
                    break;
                case MappingType.TemplateField:
                    imageName = @"templateField.png";
                    break;
            }

            return new BitmapImage(new System.Uri(imageUrl + imageName));
        }

        /// <summary>
        /// Labels are read once during construction, and nothing here refreshes them afterwards.
        /// </summary>
        private void SetLocalisationResources()
        {
            ConditionValueResource = LocalisationUtils.GetResource("operandUserControl_ConditionValuePlaceholder_Label");
            ConditionValueFieldResource = LocalisationUtils.GetResource("operandUserControl_ConditionValueFieldPlaceholder_Label");
            SelectSourceResource = LocalisationUtils.GetResource("operandUserControl_OpenMappingWindowSource_Tooltip");
            ChangeToFieldResource = LocalisationUtils.GetResource("operandUserControl_LiteralContextMenu_ChangeToField_Label");
            EditFieldResource = LocalisationUtils.GetResource("operandUserControl_FieldContextMenu_EditField_Label");
            ChangeToTextResource = LocalisationUtils.GetResource("operandUserControl_FieldContextMenu_ChangeToText_Label");
        }
    }
}
