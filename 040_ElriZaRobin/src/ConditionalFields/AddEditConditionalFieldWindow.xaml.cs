/*
 * Code-behind for the dialog that adds or edits a conditional field: it passes the input to the
 * view model found in DataContext, sets the window icon, and handles the test-values grid. Grid
 * handlers block edits on special test rows, route Delete and the context menu to the view model,
 * and set the parent and tag color when a new row is committed. Pressing a row's drag handle
 * records the item and the start point. A move then starts a drag once the pointer passes the
 * system drag distance and the target is valid, and the drop asks the view model to reorder by
 * index. Closing is left to the view model unless its cancel has already run.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using ElriZa.Robin.Extensions;
using ElriZa.Robin.Utility;
using Icon = System.Drawing.Icon;

namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// Interaction logic for AddEditConditionalFieldWindow.xaml
    /// </summary>
    public partial class AddEditConditionalFieldWindow : Window
    {
        /// <summary>
        /// Window-relative point where the left button went down on a drag handle; later mouse
        /// positions are compared with it to decide when a drag begins.
        /// </summary>
        private Point _startPoint;
        /// <summary>
        /// Tag of the drag handle pressed last; it is set on button down and not cleared here, so
        /// any later move with the button held reuses it.
        /// </summary>
        private object _draggedItem;

        /// <summary>
        /// Instantiates UI.
        /// </summary>
        public AddEditConditionalFieldWindow()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Runs the parameterless constructor first, so whatever DataContext InitializeComponent
        /// sets up can be read; if it is not the expected view model, the input is ignored and no
        /// icon is set.
        /// </summary>
        public AddEditConditionalFieldWindow(AddEditConditionalFieldInput dialogParams)
            : this()
        {
            if (this.DataContext is AddEditConditionalFieldWindowViewModel viewModel)
            {
                viewModel.DialogInit(dialogParams);
                SetWindowIcon(viewModel.WindowIcon);
            }
        }

        /// <summary>
        /// Also applies a fixed background. Uses the view model's icon when there is one, otherwise
        /// loads the favicon from the assembly's pack resource.
        /// </summary>
        private void SetWindowIcon(Icon windowIcon)
        {
            BrushConverter bc = new BrushConverter();
            this.Background = (Brush)bc.ConvertFrom("#F0F0F0");

            if (windowIcon != null)
            {
                this.Icon = windowIcon.ToImageSource();
            }
            else
            {
                var uri = new Uri(@"pack://application:,,,/ElriZa.Robin;component/Resources/favicon.ico");

                var src = new BitmapImage();
                src.BeginInit();
                src.UriSource = uri;
                src.EndInit();
                this.Icon = src;
            }
        }
        private void dgTestValues_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            var selectedItem = dgTestValues.SelectedItem as ConditionalValueModel;
            // The special test values stay read-only. With no selected model item, such as on the
            // new-item row, editing is allowed.
            e.Cancel = selectedItem != null
                       && (selectedItem.Source.Test == "[DEFAULT]"
                       || selectedItem.Source.Test == "[EMPTY]"
                       || selectedItem.Source.Test == "[NOTEMPTY]");
        }
        private void dgTestValues_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Delete inside an editing TextBox stays with the text; anywhere else in the grid it
            // runs the view model's delete command.
            if (Key.Delete == e.Key && !(e.OriginalSource is TextBox))
            {
                (this.DataContext as AddEditConditionalFieldWindowViewModel).DeleteTestValueCommand.Execute();
            }
        }

        private void dgTestValues_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // The menu opens only on a value row; otherwise the event is marked handled so the
            // menu stays closed. The horizontal offset keeps the menu near the cursor within the
            // grid width.
            if (dgTestValues.SelectedItem != null && dgTestValues.SelectedItem.GetType() == typeof(ConditionalValueModel))
            {
                dgTestValues.ContextMenu.VerticalOffset = 6;
                dgTestValues.ContextMenu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, dgTestValues.ContextMenu.ActualWidth, dgTestValues.ActualWidth, 19);
            }
            else
            {
                e.Handled = true;
            }
        }

        private void dgTestValues_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            // Only the column at display index 1 of the new-item row is handled here.
            if (e.Column.DisplayIndex == 1 && e.Row.Item != null && e.Row.IsNewItem)
            {
                var valueModel = e.Row.Item as ConditionalValueModel;
                var viewModel = dgTestValues.DataContext as AddEditConditionalFieldWindowViewModel;
                if (e.EditAction == DataGridEditAction.Commit)
                {
                    var box = e.EditingElement as TextBox;
                    if (box != null)
                    {
                        // A blank committed value makes the view model refresh the grid with this
                        // item; a real value links the item to the view model's field and gives it
                        // a tag color based on its row index.
                        if (string.IsNullOrWhiteSpace(box.Text))
                        {
                            viewModel?.RefreshDataGrid(valueModel);
                        }
                        else
                        {
                            valueModel.Parent = viewModel.Field;
                            valueModel.SetTagColor(e.Row.GetIndex(), null);
                        }
                    }
                }
                else
                {
                    // A cancelled edit refreshes the grid without an item.
                    viewModel?.RefreshDataGrid(null);
                }
            }
        }

        private void dragHandle_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var dragHandler = sender as Image;
            _draggedItem = dragHandler.Tag;
            // Window-relative, to match the coordinates read in the move handler.
            _startPoint = e.GetPosition(null);
        }

        private void dragHandle_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point mousePos = e.GetPosition(null);
                Vector diff = this._startPoint - mousePos;

                // A drag starts only after the pointer moves past the system minimum on either
                // axis, so a plain click does not start one. Example: with a minimum of 4, moving
                // 3 right and 5 down starts it.
                if (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    DataGridRow row = AncestorUtils.FindAncestor<DataGridRow>((DependencyObject)e.OriginalSource);
                    if (row != null)
                    {
                        // The target is the item of the row under the pointer; a drag is offered
                        // only when CanMoveItem accepts the pressed item against it.
                        var dropLocation = GetDropLocationItem(ref row);
                        if (_draggedItem != null && row != null
                               && CanMoveItem(_draggedItem, dropLocation))
                        {
                            // The model itself is the drag data, and the Drop handler reads it
                            // back by type.
                            DragDrop.DoDragDrop(row, _draggedItem, DragDropEffects.Move);
                        }
                    }
                }
            }
        }

        private void dgTestValues_Drop(object sender, DragEventArgs e)
        {
            ConditionalValueModel valueModel = (ConditionalValueModel)e.Data.GetData(typeof(ConditionalValueModel));
            if (valueModel != null)
            {
                int sourceIndex = dgTestValues.Items.IndexOf(valueModel);

                DataGridRow targetRow = AncestorUtils.FindAncestor<DataGridRow>((DependencyObject)e.OriginalSource);

                // A drop below the rows, where no row is found, targets the last index: with 5
                // items, targetIndex is 4.
                int targetIndex = targetRow == null ? dgTestValues.Items.Count - 1 : dgTestValues.Items.IndexOf(targetRow.Item);

                var viewModel = (this.DataContext as AddEditConditionalFieldWindowViewModel);

                if (viewModel != null)
                {
                    viewModel.ReorderItems(sourceIndex, targetIndex);
                }
            }
        }

        //Getting the drop location item
        private object GetDropLocationItem(ref DataGridRow targetRow)
        {
            // A row's DataContext is its bound item; the ref parameter is not reassigned.
            return targetRow.DataContext;
        }

        //Validating Move is enable or not
        private Boolean CanMoveItem(object source, object target)
        {
            // A move needs two different ConditionalValueModel instances, compared by reference,
            // that share the same Parent, and the target must not be a special test string. The
            // exact type checks reject subclasses.
            if (source == null || target == null || source == target || source.GetType() != typeof(ConditionalValueModel) || target.GetType() != typeof(ConditionalValueModel) || ((ConditionalValueModel)source).Parent != ((ConditionalValueModel)target).Parent || ((ConditionalValueModel)target).IsSpecialTestString == true)
            {
                return false;
            }
            return true;
        }

        private void AddEditConditionalFieldWindow_OnClosing(object sender, CancelEventArgs e)
        {
            // A cancel already set by another handler is kept.
            if (!e.Cancel)
            {
                if (this.DataContext is AddEditConditionalFieldWindowViewModel viewModel)
                {
                    var window = sender as Window;
                    if (!viewModel.HasExecutedCancel)
                    {
                        // If cancel has not already run, the view model decides, and the window
                        // closes only if IsCancelling returns true.
                        e.Cancel = !viewModel.IsCancelling(window, false);
                    }
                }
            }
        }

        private void AddEditConditionalFieldWindow_OnClosed(object sender, EventArgs e)
        {
            if (this.DataContext is AddEditConditionalFieldWindowViewModel viewModel)
            {
                // Clears the flag so it starts false the next time this view model is used.
                viewModel.HasExecutedCancel = false;
            }
        }
    }
}
