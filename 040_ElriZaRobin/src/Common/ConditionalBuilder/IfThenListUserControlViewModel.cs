/*
 * Edits an ordered chain of if / else-if statements, each shown by its own
 * IfThenUserControlViewModel, plus one shared else text. The constructor wraps every source
 * statement in a child view model, then lays out labels, tooltips and visibilities by position. It
 * relabels again after every add or delete. Only the last child holds the else text. Adding or
 * deleting moves that text so it stays on whichever child is last, and the FalseValue property
 * reads it from there. ParameterIds walks every child's conditions and texts to list the ids of
 * calculation parameters that the chain uses.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Mapping;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class IfThenListUserControlViewModel : BindableBase
    {
        private readonly IConditionBuilderContext _context;
        private readonly IUIApplicationFacadeService _iuiApplicationFacadeService;
        private IEventAggregator _eventAggregator;
        /// <summary>
        /// Built from the same context as the child view models, so name lookups for ${...}
        /// placeholders search the same calculation parameters that the children add to.
        /// </summary>
        private LeapFunctionParameterHelper _leapFunctionParameterHelper;

        public DelegateCommand AddIfThenStatementCommand { get; private set; }
        public DelegateCommand<object> DeleteIfThenStatementCommand { get; private set; }

        /// <summary>
        /// sourceIfThenStatements must not be null, because Select would throw on it. An empty list
        /// gives an empty chain, and then falseValue is dropped.
        /// </summary>
        public IfThenListUserControlViewModel(IConditionBuilderContext context, List<IfThenStatement> sourceIfThenStatements, string falseValue, IUIApplicationFacadeService iuiApplicationFacadeService, IEventAggregator eventAggregator)
        {
            _context = context;
            _iuiApplicationFacadeService = iuiApplicationFacadeService;
            _eventAggregator = eventAggregator;
            _leapFunctionParameterHelper = new LeapFunctionParameterHelper(context, iuiApplicationFacadeService, eventAggregator);

            AddIfThenStatementCommand = new DelegateCommand(AddIfThenStatement);
            DeleteIfThenStatementCommand = new DelegateCommand<object>(DeleteIfThenStatement);

            IfThenStatements = new ObservableCollection<IfThenUserControlViewModel>(sourceIfThenStatements.Select(a => ConvertToViewModel(a)));

            IfThenUserControlViewModel lastIfThenStatement = IfThenStatements.LastOrDefault();

            if (lastIfThenStatement != null)
            {
                // Else text is kept only on the last child; earlier children leave FalseValue
                // unset.
                lastIfThenStatement.FalseValue = falseValue;
            }

            // Subscribed only after the initial fill, so the layout for the initial children comes
            // from the explicit call on the next line rather than from collection events.
            IfThenStatements.CollectionChanged += OnCollectionChanged;

            SetElseClauseVisibilityAndIfTextLabel();
        }

        private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Sets delete visibility by count; the branches below write that same visibility
            // again.
            SetElseClauseVisibilityAndIfTextLabel();

            if (IfThenStatements.Count == 1)
            {
                IfThenStatements[0].ConditionBuilderDataContext.DeleteIfThenStatementVisibility = System.Windows.Visibility.Collapsed;
            }
            else
            {
                foreach (IfThenUserControlViewModel IfThenStatement in IfThenStatements)
                {
                    IfThenStatement.ConditionBuilderDataContext.DeleteIfThenStatementVisibility = System.Windows.Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// Layout follows position. For three statements, index 0 gets the If label and delete
        /// tooltip. Indexes 1 and 2 get the Else-if label and tooltip. Only index 2 shows the else
        /// clause, and all three show delete because the count is above one. With one statement,
        /// delete is collapsed.
        /// </summary>
        private void SetElseClauseVisibilityAndIfTextLabel()
        {
            for (int i = 0; i < IfThenStatements.Count; i++)
            {
                IfThenUserControlViewModel statement = IfThenStatements[i];

                statement.ConditionBuilderDataContext.DeleteIfThenStatementVisibility = IfThenStatements.Count > 1 ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                statement.ElseClauseVisibility = i == IfThenStatements.Count - 1 ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                statement.IfTextLabel = i > 0 ? LocalisationUtils.GetResource("conditionBuilderUserControl_ElseIf_Label") : LocalisationUtils.GetResource("conditionBuilderUserControl_If_Label");
                statement.DeleteTooltip = i > 0 ? LocalisationUtils.GetResource("conditionBuilderUserControl_DeleteElseIf_Tooltip") : LocalisationUtils.GetResource("conditionBuilderUserControl_DeleteIf_Tooltip");
            }
        }

        /// <summary>
        /// Runs only when the argument is a child view model and the user answers Yes in the
        /// confirmation box. The message names the block by its upper-cased If or Else-if label.
        /// </summary>
        private void DeleteIfThenStatement(object obj)
        {
            var viewModel = obj as IfThenUserControlViewModel;
            if (viewModel != null)
            {
                var confirmCustomMessageBoxViewModel = new CustomMessageBoxInput()
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_Confirm_Title"),
                    Message = (string.Format(LocalisationUtils.GetResource("customMessageBox_DeleteBlock_Message"), viewModel.IfTextLabel.ToUpper()) ?? ""),
                    Button = CustomMessageBoxButton.YesNo,
                    Icon = System.Windows.MessageBoxImage.Question
                };

                var confirmResult = CustomMessageBoxWindow.ShowCustomMessageBox(confirmCustomMessageBoxViewModel);
                if (confirmResult?.Result == CustomMessageBoxResult.Yes)
                {
                    IfThenUserControlViewModel lastIfThenStatement = IfThenStatements.LastOrDefault();
                    bool deletingLastStatement = false;
                    string falseValue = string.Empty;

                    if (lastIfThenStatement != null)
                    {
                        // Reference comparison: only the child currently last in the list carries
                        // the else text, so only its removal needs to save that text.
                        if (viewModel == lastIfThenStatement)
                        {
                            deletingLastStatement = true;
                            falseValue = lastIfThenStatement.FalseValue;
                        }
                    }

                    // Remove returns false when the view model is not in this list, and then
                    // nothing else changes.
                    if (IfThenStatements.Remove(viewModel))
                    {
                        if (deletingLastStatement)
                        {
                            lastIfThenStatement = IfThenStatements.LastOrDefault();
                            // Hands the saved else text to the new last child. Example: with A, B,
                            // C and else text "x" on C, deleting C leaves A, B with "x" on B.
                            lastIfThenStatement.FalseValue = falseValue;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Appends a default statement as a new Else-if. When the list is not empty, the else text
        /// moves from the old last child to the new one, so it stays at the end of the chain.
        /// </summary>
        private void AddIfThenStatement()
        {
            var newIfThenStatement = ConditionBuilderHelper.CreateDefaultIfThenStatement();
            var newIfThenStatementViewModel = new IfThenUserControlViewModel(_context, newIfThenStatement, _iuiApplicationFacadeService, _eventAggregator);

            IfThenUserControlViewModel lastIfThenStatement = IfThenStatements.LastOrDefault();
            if (lastIfThenStatement != null)
            {
                newIfThenStatementViewModel.FalseValue = lastIfThenStatement.FalseValue;
                lastIfThenStatement.FalseValue = string.Empty;
            }

            IfThenStatements.Add(newIfThenStatementViewModel);
        }

        /// <summary>
        /// Computed on every read, so it reflects the statements' current edits.
        /// </summary>
        public List<string> ParameterIds
        {
            get
            {
                return GetUtilizedParameterIds();
            }
        }

        /// <summary>
        /// Each child's SourceIfThenStatement getter copies the current expressions and then-text
        /// into the model first. Operands count only when typed as a function parameter with a
        /// non-empty id. Placeholders in the then and else texts count only if a parameter with
        /// that name exists.
        /// </summary>
        private List<string> GetUtilizedParameterIds()
        {
            var result = new List<string>();
            foreach (IfThenUserControlViewModel ifThenStatement in IfThenStatements)
            {
                // Handle boolean expressions
                foreach (BooleanExpression expression in ifThenStatement.SourceIfThenStatement.Expressions)
                {
                    // Handle left operands first
                    if (expression.LeftOperand.Type == OperandTypes.LeapFunctionParameterType && !string.IsNullOrEmpty(expression.LeftOperand.ParameterId))
                    {
                        result.Add(expression.LeftOperand.ParameterId);
                    }

                    // Now right operands
                    if (expression.RightOperand.Type == OperandTypes.LeapFunctionParameterType && !string.IsNullOrEmpty(expression.RightOperand.ParameterId))
                    {
                        result.Add(expression.RightOperand.ParameterId);
                    }
                }

                // Now for the true clause
                List<string> trueValueParameterIds = _leapFunctionParameterHelper.GetEmbeddedTextParameters(ifThenStatement.TrueValue);
                if (trueValueParameterIds.Count > 0)
                {
                    result.AddRange(trueValueParameterIds);
                }

                // Lastly for the false clause
                if (!string.IsNullOrEmpty(ifThenStatement.FalseValue))
                {
                    List<string> falseValueParameterIds = _leapFunctionParameterHelper.GetEmbeddedTextParameters(ifThenStatement.FalseValue);
                    if (falseValueParameterIds.Count > 0)
                    {
                        result.AddRange(falseValueParameterIds);
                    }
                }
            }

            // Drops duplicates and keeps the first-seen order, so a parameter used in several
            // clauses appears once.
            return result.Distinct().ToList();
        }

        public ObservableCollection<IfThenUserControlViewModel> IfThenStatements
        {
            get
            {
                return _ifThenStatements;
            }
            set
            {
                SetProperty(ref _ifThenStatements, value, nameof(IfThenStatements));
            }
        }

        /// <summary>
        /// Else text of the whole chain, read from the last child; empty string when there are no
        /// statements.
        /// </summary>
        public string FalseValue
        {
            get
            {
                IfThenUserControlViewModel lastIfThenUC = IfThenStatements.LastOrDefault();
                if (lastIfThenUC != null)
                {
                    return lastIfThenUC.FalseValue;
                }
                return string.Empty;
            }
        }

        private IfThenUserControlViewModel ConvertToViewModel(IfThenStatement statement)
        {
            return new IfThenUserControlViewModel(_context, statement, _iuiApplicationFacadeService, _eventAggregator);
        }

        private ObservableCollection<IfThenUserControlViewModel> _ifThenStatements;
    }
}
