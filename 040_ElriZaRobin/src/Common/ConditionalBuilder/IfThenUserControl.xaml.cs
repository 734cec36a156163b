/*
 * Holds the view model for one if-then block and the control that shows it. The view model wraps
 * an IfThenStatement model. It builds a nested condition-builder view model for the expressions
 * and holds the then text and an else text, which the owning list keeps only on the last block.
 * Two commands open the mapping dialog through LeapFunctionParameterHelper and insert the chosen
 * parameter into the then or else text as a ${Name} placeholder at the caret. The control
 * re-raises add-else-if and delete as bubbling routed events, with the block's view model as the
 * event source.
 */
using System.Linq;
using System.Reactive.Subjects;
using System.Windows;
using System.Windows.Controls;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Mapping;
using ElriZa.Robin.Utility;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class IfThenUserControlViewModel : BindableBase
    {
        public DelegateCommand AddThenTextParameterCommand { get; private set; }
        public DelegateCommand AddElseTextParameterCommand { get; private set; }

        /// <summary>
        /// SourceIfThenStatement is assigned before TrueValue because the TrueValue setter writes
        /// into the model. The nested view model receives the statement's expressions and gets
        /// delete visible by default; the owning list then resets that by position.
        /// </summary>
        public IfThenUserControlViewModel(IConditionBuilderContext context, IfThenStatement statement, IUIApplicationFacadeService uiApplicationFacadeService, IEventAggregator eventAggregator)
        {
            SourceIfThenStatement = statement;
            _leapFunctionParameterHelper = new LeapFunctionParameterHelper(context, uiApplicationFacadeService, eventAggregator);

            ConditionBuilderDataContext = new ConditionBuilderUserControlViewModel(context, statement.Expressions, uiApplicationFacadeService, eventAggregator);
            TrueValue = statement.TrueValue;
            ConditionBuilderDataContext.DeleteIfThenStatementVisibility = System.Windows.Visibility.Visible;

            InitCommands();
            SetLocalisationResources();
        }

        public IfThenStatement SourceIfThenStatement
        {
            get
            {
                // Syncs the model on each read. Expressions are rebuilt from the nested view
                // model's current expression wrappers and the then text is copied in, so the
                // caller receives the model with current edits. FalseValue is not copied here.
                _sourceIfThenStatement.Expressions = ConditionBuilderDataContext.Expressions.Select(a => a.SourceExpression).ToList();
                _sourceIfThenStatement.TrueValue = TrueValue;
                return _sourceIfThenStatement;
            }
            set
            {
                SetProperty(ref _sourceIfThenStatement, value, nameof(SourceIfThenStatement));
            }
        }

        public ConditionBuilderUserControlViewModel ConditionBuilderDataContext
        {
            get
            {
                return _conditionBuilderDataContext;
            }
            set
            {
                SetProperty(ref _conditionBuilderDataContext, value, nameof(ConditionBuilderDataContext));
            }
        }

        /// <summary>
        /// The setter writes through to the wrapped model only when SetProperty reports a change.
        /// </summary>
        public string TrueValue
        {
            get
            {
                return _trueValue;
            }
            set
            {
                if (SetProperty(ref _trueValue, value, nameof(TrueValue)))
                {
                    _sourceIfThenStatement.TrueValue = value;
                }
            }
        }

        /// <summary>
        /// Held only on this view model. The owning list moves it between blocks so that just the
        /// last one carries it.
        /// </summary>
        public string FalseValue
        {
            get
            {
                return _falseValue;
            }
            set
            {
                SetProperty(ref _falseValue, value, nameof(FalseValue));
            }
        }

        public string DeleteTooltip
        {
            get
            {
                return _deleteTooltip;
            }
            set
            {
                SetProperty(ref _deleteTooltip, value, nameof(DeleteTooltip));
            }
        }

        public string IfTextLabel
        {
            get
            {
                return _ifTextLabel;
            }
            set
            {
                SetProperty(ref _ifTextLabel, value, nameof(IfTextLabel));
            }
        }

        public System.Windows.Visibility ElseClauseVisibility
        {
            get
            {
                return _elseClauseVisibility;
            }
            set
            {
                SetProperty(ref _elseClauseVisibility, value, nameof(ElseClauseVisibility));
            }
        }

        /// <summary>
        /// Caret position in the then text box, used as the insertion point for a new placeholder.
        /// </summary>
        public int ThenTextCaretIndex
        {
            get
            {
                return _thenTextCaretIndex;
            }
            set
            {
                SetProperty(ref _thenTextCaretIndex, value, nameof(ThenTextCaretIndex));
            }
        }

        /// <summary>
        /// Opens the mapping dialog with no preselected parameter. If it returns a parameter, its
        /// name is inserted as ${Name}, the same form that GetEmbeddedTextParameters later parses.
        /// </summary>
        private void AddTextParameterToThenClause()
        {
            // Handle when the position has changed because of an auto-complete data being added
            int caretIndex = ThenTextCaretIndex;
            // Clamps a stale caret so Insert stays in range. Example: text "abc" with caret 5
            // becomes 3, giving "abc${Total}" for a parameter named Total.
            if (TrueValue.Length < caretIndex)
            {
                caretIndex = TrueValue.Length;
            }

            LeapFunctionParameter param = _leapFunctionParameterHelper.AddEditParameter(string.Empty, LocalisationUtils.GetResource("ifThenUserControl_Then_OpenMappingWindowTextParameter_Title"));
            if (param != null)
            {
                // Assigning through the property also updates the wrapped model's TrueValue. A
                // cancelled dialog returns null and leaves the text as it was.
                TrueValue = TrueValue.Insert(caretIndex, "${" + param.Name + "}");
            }
        }

        public int ElseTextCaretIndex
        {
            get
            {
                return _elseTextCaretIndex;
            }
            set
            {
                SetProperty(ref _elseTextCaretIndex, value, nameof(ElseTextCaretIndex));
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
                SetProperty(ref _thenResource, value, nameof(ThenResource));
            }
        }

        public string ThenAddFieldButtonResource
        {
            get
            {
                return _thenAddFieldButtonResource;
            }
            set
            {
                SetProperty(ref _thenAddFieldButtonResource, value, nameof(ThenAddFieldButtonResource));
            }
        }

        public string AddElseIfButtonResource
        {
            get
            {
                return _addElseIfButtonResource;
            }
            set
            {
                SetProperty(ref _addElseIfButtonResource, value, nameof(AddElseIfButtonResource));
            }
        }

        public string ElseResource
        {
            get
            {
                return _elseResource;
            }
            set
            {
                SetProperty(ref _elseResource, value, nameof(ElseResource));
            }
        }

        public string ElseAddFieldButtonResource
        {
            get
            {
                return _elseAddFieldButtonResource;
            }
            set
            {
                SetProperty(ref _elseAddFieldButtonResource, value, nameof(ElseAddFieldButtonResource));
            }
        }

        /// <summary>
        /// Same as the then variant but for the else text, which can be null on a block that has
        /// never held an else value.
        /// </summary>
        private void AddTextParameterToElseClause()
        {
            int caretIndex = ElseTextCaretIndex;
            // Replaces null with empty so that Length and Insert below can run.
            if (FalseValue == null)
            {
                FalseValue = string.Empty;
            }

            // Handle when the position has changed because of an auto-complete data being added
            if (FalseValue.Length < caretIndex)
            {
                caretIndex = FalseValue.Length;
            }

            LeapFunctionParameter param = _leapFunctionParameterHelper.AddEditParameter(string.Empty, LocalisationUtils.GetResource("ifThenUserControl_Else_OpenMappingWindowTextParameter_Title"));
            if (param != null)
            {
                // The new text stays on this view model only; the owning list reads it when this
                // block is last.
                FalseValue = FalseValue.Insert(caretIndex, "${" + param.Name + "}");
            }
        }

        private void InitCommands()
        {
            AddThenTextParameterCommand = new DelegateCommand(AddTextParameterToThenClause);
            AddElseTextParameterCommand = new DelegateCommand(AddTextParameterToElseClause);
        }

        /// <summary>
        /// Fills the display strings once, from localisation resources.
        /// </summary>
        private void SetLocalisationResources()
        {
            ThenResource = LocalisationUtils.GetResource("ifThenUserControl_Then_Label");
            ThenAddFieldButtonResource = LocalisationUtils.GetResource("ifThenUserControl_ThenAddFieldButton_Label");
            AddElseIfButtonResource = LocalisationUtils.GetResource("ifThenUserControl_AddElseIfButton_Label");
            ElseResource = LocalisationUtils.GetResource("ifThenUserControl_Else_Label");
            ElseAddFieldButtonResource = LocalisationUtils.GetResource("ifThenUserControl_ElseAddFieldButton_Label");
        }

        private LeapFunctionParameterHelper _leapFunctionParameterHelper;
        private IfThenStatement _sourceIfThenStatement;
        private ConditionBuilderUserControlViewModel _conditionBuilderDataContext;
        private string _trueValue;
        private string _falseValue;
        private string _deleteTooltip;
        private string _ifTextLabel;
        private System.Windows.Visibility _elseClauseVisibility;
        private int _thenTextCaretIndex;
        private int _elseTextCaretIndex;
        private string _thenResource;
        private string _thenAddFieldButtonResource;
        private string _addElseIfButtonResource;
        private string _elseResource;
        private string _elseAddFieldButtonResource;
    }

    /// <summary>
    /// Interaction logic for IfThenUserControl.xaml
    /// </summary>
    public partial class IfThenUserControl : UserControl
    {
        public IfThenUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Bubbling routed event that tells an ancestor this block should be deleted.
        /// </summary>
        public static readonly RoutedEvent DeleteIfThenStatementEvent = EventManager.RegisterRoutedEvent("DeleteIfThenStatement", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ConditionBuilderUserControl));

        public event RoutedEventHandler DeleteIfThenStatement
        {
            add { AddHandler(DeleteIfThenStatementEvent, value); }
            remove { RemoveHandler(DeleteIfThenStatementEvent, value); }
        }

        /// <summary>
        /// Bubbling routed event asking an ancestor to add an else-if block.
        /// </summary>
        public static readonly RoutedEvent AddElseIfEvent = EventManager.RegisterRoutedEvent("AddElseIf", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(IfThenUserControl));

        public event RoutedEventHandler AddElseIf
        {
            add { AddHandler(AddElseIfEvent, value); }
            remove { RemoveHandler(AddElseIfEvent, value); }
        }

        /// <summary>
        /// Raises AddElseIf with this control's view model as the source, so a handler can tell
        /// which block was clicked. The source is null if the DataContext is some other type.
        /// </summary>
        private void btnAddElseIf_Click(object sender, RoutedEventArgs e)
        {
            var context = DataContext as IfThenUserControlViewModel;
            RoutedEventArgs routedeventargs = new RoutedEventArgs(AddElseIfEvent, context);
            RaiseEvent(routedeventargs);
        }

        /// <summary>
        /// Turns the nested condition builder's delete request into a DeleteIfThenStatement event
        /// whose source is this block's view model.
        /// </summary>
        private void conditionBuilder_DeleteConditionBuilder(object sender, RoutedEventArgs e)
        {
            var context = DataContext as IfThenUserControlViewModel;
            RoutedEventArgs routedeventargs = new RoutedEventArgs(DeleteIfThenStatementEvent, context);
            RaiseEvent(routedeventargs);
        }
    }
}
