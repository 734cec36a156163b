/*
 * Copies text typed into the choice-text column of a DataGrid back onto the row's OptionItemModel
 * when a cell edit ends. The handler is subscribed when the behavior attaches and removed when it
 * detaches. The handler checks the column header, the editing TextBox, the grid and the row item
 * in turn, and does nothing if any check fails.
 */
using System.Windows.Controls;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Questions.AddEdit;
using Microsoft.Xaml.Behaviors;

namespace ElriZa.Robin.Behaviors
{
    public class DataGridSetOptionItemModelText : Behavior<DataGrid>
    {
        #region Behaviour

        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.CellEditEnding += OnCellEditEnding;
        }

        #endregion

        #region Task

        private void OnCellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            var _resourceHeader = LocalisationUtils.GetResource("addEditQuestionWindow_AnswerTab_ChoiceTextColumn_Label");
            // The column is recognised by comparing its header with the current localised label,
            // so a header that differs from that resource text is never updated.
            if (e.Column.Header.Equals(_resourceHeader))
            {
                var _textBox = e.EditingElement as TextBox;
                if (_textBox != null)
                {
                    var _senderDataGrid = sender as DataGrid;
                    if (_senderDataGrid != null)
                    {
                        // The row's index picks the matching entry in Items; a row whose item is
                        // not an OptionItemModel is skipped.
                        var _data = _senderDataGrid.Items[e.Row.GetIndex()] as OptionItemModel;
                        if (_data != null)
                        {
                            _data.Text = _textBox.Text;
                        }
                    }
                }
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.CellEditEnding -= OnCellEditEnding;
        }

        #endregion
    }
}
