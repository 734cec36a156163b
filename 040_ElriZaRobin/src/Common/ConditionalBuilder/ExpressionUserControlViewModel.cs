/*
 * Represents one condition row: it wraps a BooleanExpression and builds two
 * OperandUserControlViewModel children for its left and right operands. Edits live in this view
 * model's properties and are copied back into the wrapped expression only when SourceExpression is
 * read. When either operand reports a field value change while the opposite operand is a literal,
 * the parameter's data type is resolved and given to that literal. Setting LogicalOperator
 * publishes LogicalOperatorChangedEvent so the parent list can refresh its labels.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Services.Extensions;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class ExpressionUserControlViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;
        private BooleanExpression _sourceExpression;
        private OperandUserControlViewModel _leftOperand;
        private ComparisonOperators _comparisonOperator;
        private bool _showLogicalOperator;
        private string _visibility;
        private OperandUserControlViewModel _rightOperand;
        private LogicalOperators _logicalOperator;
        private string _addConditionButtonResource;
        private string _deleteConditionButtonResource;

        /// <summary>
        /// LogicalOperator is assigned through its setter, so constructing a row already publishes
        /// LogicalOperatorChangedEvent.
        /// </summary>
        public ExpressionUserControlViewModel(IConditionBuilderContext context, BooleanExpression expression, IUIApplicationFacadeService iuiApplicationFacadeService, IEventAggregator eventAggregator)
        {
            _eventAggregator = eventAggregator;

            SourceExpression = expression;
            LeftOperand = new OperandUserControlViewModel(context, expression.LeftOperand, true, iuiApplicationFacadeService, eventAggregator);
            LeftOperand.OnFieldValueChanged += LeftOperand_OnFieldValueChanged;
            RightOperand = new OperandUserControlViewModel(context, expression.RightOperand, false, iuiApplicationFacadeService, eventAggregator);
            RightOperand.OnFieldValueChanged += RightOperand_OnFieldValueChanged;

            ComparisonOperator = expression.ComparisonOperator;
            LogicalOperator = expression.LogicalOperator;

            SetLocalisationResources();
        }

        /// <summary>
        /// Mirror of the left-side handler. The parameter's DataType is overwritten in place when
        /// its default value names a data type; an empty or null name leaves the existing type.
        /// </summary>
        private void RightOperand_OnFieldValueChanged(LeapFunctionParameter parameter)
        {
            if (LeftOperand.SourceOperand.Type == OperandTypes.Literal)
            {
                parameter.DataType = GetDefaultDataType(parameter.DefaultValue, parameter.DataType);
                LeftOperand.SourceOperand.LiteralDataType = parameter.DataType;
            }
        }

        private void LeftOperand_OnFieldValueChanged(LeapFunctionParameter parameter)
        {
            if (RightOperand.SourceOperand.Type == OperandTypes.Literal)
            {
                parameter.DataType = GetDefaultDataType(parameter.DefaultValue, parameter.DataType);
                RightOperand.SourceOperand.LiteralDataType = parameter.DataType;
            }
        }

        /// <summary>
        /// The getter has side effects: each read overwrites the wrapped expression's four fields
        /// from the current view model state before returning it, so the wrapped object is mutated.
        /// </summary>
        public BooleanExpression SourceExpression
        {
            get {
                _sourceExpression.LogicalOperator = LogicalOperator;
                _sourceExpression.LeftOperand = LeftOperand.SourceOperand;
                _sourceExpression.ComparisonOperator = ComparisonOperator;
                _sourceExpression.RightOperand = RightOperand.SourceOperand;

                return _sourceExpression;
            }
            // Only stores the reference; it does not rebuild LeftOperand or RightOperand.
            set { SetProperty(ref _sourceExpression, value); }
        }

        public OperandUserControlViewModel LeftOperand
        {
            get { return _leftOperand; }
            set { SetProperty(ref _leftOperand, value); }
        }

        public ComparisonOperators ComparisonOperator
        {
            get { return _comparisonOperator; }
            set { SetProperty(ref _comparisonOperator, value); }
        }

        public bool ShowLogicalOperator
        {
            get { return _showLogicalOperator; }
            set { SetProperty(ref _showLogicalOperator, value); }
        }

        /// <summary>
        /// Holds a Visibility enum name as text, set by the parent list's layout pass.
        /// </summary>
        public string Visibility
        {
            get { return _visibility; }
            set { SetProperty(ref _visibility, value); }
        }

        public OperandUserControlViewModel RightOperand
        {
            get { return _rightOperand; }
            set { SetProperty(ref _rightOperand, value); }
        }

        public LogicalOperators LogicalOperator
        {
            get { return _logicalOperator; }
            // The event is published even when SetProperty finds the value unchanged, because its
            // return value is ignored.
            set {
                SetProperty(ref _logicalOperator, value);
                _eventAggregator.GetEvent<LogicalOperatorChangedEvent>().Publish();
            }
        }

        public string AddConditionButtonResource
        {
            get { return _addConditionButtonResource; }
            set { SetProperty(ref _addConditionButtonResource, value); }
        }

        public string DeleteConditionButtonResource
        {
            get { return _deleteConditionButtonResource; }
            set { SetProperty(ref _deleteConditionButtonResource, value); }
        }

        /// <summary>
        /// Falls back to the given type when the value's DataType string is null or empty;
        /// otherwise converts that string with ToLeapDataType.
        /// </summary>
        private DataType GetDefaultDataType(LeapValue mapping, DataType defaultDataType)
        {
            return !string.IsNullOrEmpty(mapping.DataType) ? mapping.DataType.ToLeapDataType() : defaultDataType;
        }
        /// <summary>
        /// Called once from the constructor, so the labels are not refreshed afterwards.
        /// </summary>
        private void SetLocalisationResources()
        {
            AddConditionButtonResource = LocalisationUtils.GetResource("expressionUserControl_AddConditionButton_Label");
            DeleteConditionButtonResource = LocalisationUtils.GetResource("expressionUserControl_DeleteConditionButton_Label");
        }
    }
}
