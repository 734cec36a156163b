/*
 * Backs a WPF list of boolean conditions by wrapping each BooleanExpression in an
 * ExpressionUserControlViewModel and deriving header labels from the rows' logical operators. Rows
 * are inserted or removed through commands that receive routed event args carrying the row view
 * model as OriginalSource. Any change to the Expressions collection re-runs the row layout, which
 * decides which rows show a logical operator and whether delete is visible, and re-raises
 * notifications for the two label properties. LogicalOperatorChangedEvent from a row triggers the
 * same label refresh. ParameterListChangedEvent replaces the parameter list used to print an
 * expression in the delete confirmation.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Services.Logging;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class ConditionBuilderUserControlViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private readonly IConditionBuilderContext _context;
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private readonly IEventAggregator _eventAggregator;
        /// <summary>
        /// Taken from the context's calculation at construction and replaced on each
        /// ParameterListChangedEvent; it is only used to render an expression as text for the
        /// delete confirmation.
        /// </summary>
        private List<LeapFunctionParameter> _ParameterList;
        private ObservableCollection<ExpressionUserControlViewModel> _expressions;

        public DelegateCommand<object> AddExpressionCommand { get; private set; }
        public DelegateCommand<object> DeleteExpressionCommand { get; private set; }
        /// <summary>
        /// Starts collapsed; nothing here changes it except the DeleteIfThenStatementVisibility
        /// setter, which notifies bindings.
        /// </summary>
        private Visibility _deleteIfThenStatementVisibility = Visibility.Collapsed;

        /// <summary>
        /// The context must already have CurrentCalculation set, because its Parameters are read
        /// immediately, and expressions must not be null. Each given BooleanExpression is wrapped
        /// by reference, so reading a row's SourceExpression writes the row's edits back into these
        /// same objects.
        /// </summary>
        public ConditionBuilderUserControlViewModel(IConditionBuilderContext context, List<BooleanExpression> expressions,
            IUIApplicationFacadeService iuiApplicationFacadeService, IEventAggregator eventAggregator)
        {
            _logger = LoggerFactory.Create<ConditionBuilderUserControlViewModel>();
            _context = context;
            _iuiApplicationFacadeService = iuiApplicationFacadeService;
            _eventAggregator = eventAggregator;

            _ParameterList = _context.CurrentCalculation.Parameters;


            AddExpressionCommand = new DelegateCommand<object>(ExecuteAddExpressionCommand);
            DeleteExpressionCommand = new DelegateCommand<object>(ExecuteDeleteExpressionCommand);

            Expressions = new ObservableCollection<ExpressionUserControlViewModel>(expressions.Select(a =>
            {
                return ConvertToViewModel(a);
            }));

            // Attached after the initial rows are added, so building the collection does not fire
            // this handler; that is why the constructor applies the layout explicitly at its end.
            Expressions.CollectionChanged += OnCollectionChanged;

            // The aggregator event carries no sender, so an operator change in any row that shares
            // this aggregator refreshes these labels.
            _eventAggregator.GetEvent<LogicalOperatorChangedEvent>().Subscribe(OnLogicalOperatorChanged);
            _eventAggregator.GetEvent<ParameterListChangedEvent>().Subscribe(OnParameterListChanged);
            SetLogicalOperatorAndDeleteButtonVisibility();
        }

        /// <summary>
        /// Adding or removing a row shifts positions and changes the count, so the first-row rules
        /// must be reapplied and both labels, which depend on count and operators, refreshed.
        /// </summary>
        private void OnCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            SetLogicalOperatorAndDeleteButtonVisibility();
            OnLogicalOperatorChanged();
        }

        private void OnLogicalOperatorChanged()
        {
            RaisePropertyChanged("IfLogicalOperatorLabel");
            RaisePropertyChanged("IfExpressionCountLabel");
        }
        private void OnParameterListChanged(List<LeapFunctionParameter> parameters)
        {
            _ParameterList = parameters;
        }

        /// <summary>
        /// The first row never shows a logical operator, since nothing comes before it to join. The
        /// delete control is Hidden only when exactly one row exists; with two or more rows every
        /// row is Visible. The value is stored as the enum name string, e.g. "Hidden".
        /// </summary>
        private void SetLogicalOperatorAndDeleteButtonVisibility()
        {
            for (int i = 0; i < Expressions.Count; i++)
            {
                Expressions[i].ShowLogicalOperator = (i > 0);
                Expressions[i].Visibility = ((i == 0) && (Expressions.Count == 1))
                    ? Visibility.Hidden.ToString()
                    : Visibility.Visible.ToString();
            }
        }

        /// <summary>
        /// Returns null for zero or one row, or when the rows after the first mix And and Or;
        /// otherwise the localised And or Or label.
        /// </summary>
        public string IfLogicalOperatorLabel
        {
            get
            {
                if (Expressions != null && Expressions.Count > 1)
                {
                    var logicalOperator = GetCommonLogicalOperator();
                    if (logicalOperator != null)
                    {
                        switch (logicalOperator)
                        {
                            case LogicalOperators.And:
                                return LocalisationUtils.GetResource("conditionBuilderUserControl_IfLogicalOperatorAnd_Label");
                            case LogicalOperators.Or:
                                return LocalisationUtils.GetResource("conditionBuilderUserControl_IfLogicalOperatorOr_Label");
                        }
                    }
                    return null;
                }
                return null;
            }
        }
        /// <summary>
        /// One row gives the single label; zero or several rows give the "numerous" label, prefixed
        /// by another resource when the operators after the first agree. With zero rows, Skip(1) is
        /// empty, All returns true, And is reported and the prefix is added.
        /// </summary>
        public string IfExpressionCountLabel
        {
            get
            {
                string label = null;
                if (Expressions != null)
                {
                    if (Expressions.Count == 1)
                    {
                        label = LocalisationUtils.GetResource("conditionBuilderUserControl_IfExpressionCountSingle_Label");
                    }
                    else
                    {
                        label = LocalisationUtils.GetResource("conditionBuilderUserControl_IfExpressionCountNumerous_Label");
                        var commonLogicalOperator = GetCommonLogicalOperator();
                        if (commonLogicalOperator != null)
                        {
                            label = LocalisationUtils.GetResource("conditionBuilderUserControl_IfExpressionCountNumerous_HasCommonLogicalOperator_Label") + " " + label;
                        }
                    }
                }
                return label;
            }
        }

        /// <summary>
        /// The first row's operator is skipped because it is never shown. Example: rows with Or,
        /// And, And yield And; Or, And, Or yield null. With one row or none, All over the empty
        /// sequence is true, so And is returned.
        /// </summary>
        private LogicalOperators? GetCommonLogicalOperator()
        {
            if (Expressions.Skip(1).All(x => x.LogicalOperator.Equals(LogicalOperators.And)))
            {
                return LogicalOperators.And;
            }
            if (Expressions.Skip(1).All(x => x.LogicalOperator.Equals(LogicalOperators.Or)))
            {
                return LogicalOperators.Or;
            }
            return null;
        }

        public ObservableCollection<ExpressionUserControlViewModel> Expressions
        {
            get { return _expressions; }
            set { SetProperty(ref _expressions, value); }
        }
        /// <summary>
        /// Recomputed on every read, and each read also writes every row's current operands and
        /// operators back into its BooleanExpression through SourceExpression.
        /// </summary>
        public List<string> ParameterIds
        {
            get => GetUtilizedParametersIds();
        }

        /// <summary>
        /// Only operands of type Parameter with a non-empty id are counted, from both sides of each
        /// row; Distinct removes ids repeated within or across rows.
        /// </summary>
        private List<string> GetUtilizedParametersIds()
        {
            var paramIds = new List<string>();
            foreach (var expression in Expressions)
            {
                var exp = expression.SourceExpression;

                if (exp.LeftOperand.Type == OperandTypes.Parameter && !string.IsNullOrEmpty(exp.LeftOperand.ParameterId))
                {
                    paramIds.Add(exp.LeftOperand.ParameterId);
                }
                if (exp.RightOperand.Type == OperandTypes.Parameter && !string.IsNullOrEmpty(exp.RightOperand.ParameterId))
                {
                    paramIds.Add(exp.RightOperand.ParameterId);
                }
            }
            return paramIds.Distinct().ToList();
        }

        /// <summary>
        /// Inserts a blank expression directly after the row that raised the event. A
        /// non-RoutedEventArgs argument causes a NullReferenceException. If the row is not found,
        /// IndexOf returns -1 and the new row goes to index 0. LogicalOperator is not set, so it
        /// keeps whatever BooleanExpression initialises it to.
        /// </summary>
        private void ExecuteAddExpressionCommand(object eventArgs)
        {
            var expression = (eventArgs as RoutedEventArgs).OriginalSource as ExpressionUserControlViewModel;
            var expressionIndex = Expressions.IndexOf(expression);

            var lhs = new Operand(string.Empty);
            var rhs = new Operand(string.Empty, default(DataType));

            var newExp = new BooleanExpression
            {
                LeftOperand = lhs,
                ComparisonOperator = default(ComparisonOperators),
                RightOperand = rhs,
            };

            var expVm = new ExpressionUserControlViewModel(_context, newExp, _iuiApplicationFacadeService, _eventAggregator);
            // The insert fires CollectionChanged, which recomputes row layout and labels.
            Expressions.Insert(expressionIndex + 1, expVm);
        }

        /// <summary>
        /// Rows whose operands pass validation need a Yes in a confirmation dialog before removal;
        /// rows that fail validation are removed without asking.
        /// </summary>
        private void ExecuteDeleteExpressionCommand(object eventArgs)
        {
            var routedEventArgs = eventArgs as RoutedEventArgs;
            var expression = routedEventArgs.OriginalSource as ExpressionUserControlViewModel;

            if (IsExpressionValid(expression.SourceExpression))
            {
                // Rendered with the latest parameter list received through
                // ParameterListChangedEvent.
                string labelExpression = expression.SourceExpression.ToString(false, _ParameterList);
                CustomMessageBoxInput customMessageBoxInput = new CustomMessageBoxInput
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_Confirm_Title"),
                    Message = LocalisationUtils.GetResource("customMessageBox_DeleteExpression_Message") + "\n" + labelExpression,
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = MessageBoxImage.Question
                };
                var result = CustomMessageBoxWindow.ShowCustomMessageBox(customMessageBoxInput);

                // A null result is treated the same as No and the row is kept.
                if (result?.Result == CustomMessageBoxResult.Yes)
                {
                    Expressions.Remove(expression);
                }
            }
            else
            {
                Expressions.Remove(expression);
            }
        }

        /// <summary>
        /// Validity means only that neither operand's Validate throws; the comparison operator is
        /// not checked. Any exception is logged at debug level and reported as false.
        /// </summary>
        private bool IsExpressionValid(BooleanExpression exp)
        {
            try
            {
                exp.LeftOperand.Validate();
                exp.RightOperand.Validate();
                return true;
            }
            catch (Exception ex)
            {
                _logger.Debug(ex);
            }
            return false;
        }
        private ExpressionUserControlViewModel ConvertToViewModel(BooleanExpression expression)
        {
            return new ExpressionUserControlViewModel(_context, expression, _iuiApplicationFacadeService, _eventAggregator);
        }

        #region ifThenListView

        public Visibility DeleteIfThenStatementVisibility
        {
            get { return _deleteIfThenStatementVisibility; }
            set { SetProperty(ref _deleteIfThenStatementVisibility, value); }
        }
        #endregion
    }

    /// <summary>
    /// Parameterless signal raised by each assignment to a row's LogicalOperator, including the one
    /// made while the row is constructed.
    /// </summary>
    public class LogicalOperatorChangedEvent : PubSubEvent
    {
    }

    /// <summary>
    /// Carries the replacement list that becomes the parent view model's parameter list.
    /// </summary>
    public class ParameterListChangedEvent : PubSubEvent<List<LeapFunctionParameter>>
    {
    }
}
