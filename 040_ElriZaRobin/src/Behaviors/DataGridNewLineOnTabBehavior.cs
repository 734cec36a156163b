/*
 * Commits the whole row being edited when Tab is pressed while a cell in the last displayed column
 * is in edit mode. A flag is raised when editing begins in that column and cleared whenever any
 * cell edit ends. Each key press checks the flag before the grid itself handles the key.
 */
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Xaml.Behaviors;

namespace ElriZa.Robin.Behaviors
{
    public class DataGridNewLineOnTabBehavior : Behavior<DataGrid>
    {
        /// <summary>
        /// True only between the start of an edit in the last column and the end of any cell edit.
        /// </summary>
        private bool _monitorForTab;

        protected override void OnAttached()
        {
            base.OnAttached();

            AssociatedObject.BeginningEdit += OnBeginningEdit;
            AssociatedObject.CellEditEnding += OnCellEditEnding;
            AssociatedObject.PreviewKeyDown += OnPreviewKeyDown;
        }

        private void OnBeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            // DisplayIndex follows the on-screen order, so with four columns only the one shown
            // fourth matches, even after the user reorders columns.
            if (e.Column.DisplayIndex == (AssociatedObject.Columns.Count - 1))
            {
                _monitorForTab = true;
            }
        }

        private void OnCellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            _monitorForTab = false;
        }

        private void OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (_monitorForTab && e.Key == Key.Tab)
            {
                AssociatedObject.CommitEdit(DataGridEditingUnit.Row, false);
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            AssociatedObject.BeginningEdit -= OnBeginningEdit;
            AssociatedObject.CellEditEnding -= OnCellEditEnding;
            AssociatedObject.PreviewKeyDown -= OnPreviewKeyDown;
            _monitorForTab = false;
        }
    }
}
