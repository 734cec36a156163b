/*
 * Code-behind for a tree list of functions. It turns double clicks and menu clicks into commands
 * on the view model held in DataContext, and it lets the user reorder the function rows by
 * drag-and-drop. The press point stored on mouse down is compared with later moves to decide when
 * a drag starts. During the drag, DragOver draws a preview line before or after the row under the
 * cursor. Drop then moves the item inside the view model's Calculations collection and calls
 * UpdateOrders. A parameter row always stands for its enclosing function row, and one preview
 * adorner at a time is tracked in a field.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Input;
using ElriZa.Robin.CustomTreeListView;
using System.Windows.Media;
using ElriZa.Robin.Utility;
using System.Linq;
using System.Windows.Documents;
using ElriZa.Services.Logging;

namespace ElriZa.Robin.Common.FunctionsList
{
    /// <summary>
    /// Interaction logic for FunctionsListUserControl.xaml
    /// </summary>
    public partial class FunctionsListUserControl : UserControl
    {
        private readonly ILogger _logger;

        public FunctionsListUserControl()
        {
            _logger = LoggerFactory.Create<FunctionsListUserControl>();
            InitializeComponent();
        }

		#region Mouse Double Click

		/// <summary>
		/// Raised by tree items on a double click; only a selected item whose data is a function
		/// runs the insert-as-field command with that function.
		/// </summary>
		private void TreeViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            TreeListViewItemV2 tvItem = sender as TreeListViewItemV2;

            // The IsSelected check lets only the selected row act when more than one container
            // reports the double click.
            if (tvItem != null && tvItem.IsSelected)
            {
                LeapFunctionModel selectedCondition = tvItem.DataContext as LeapFunctionModel;

                if (selectedCondition != null)
                {
                    var viewModel = (FunctionsListUserControlViewModel)DataContext;
                    viewModel.InsertAsFieldCommand.Execute(selectedCondition);
                }
            }
            // Marked handled on every path, including when nothing was inserted.
            e.Handled = true;
        }
        #endregion

        #region Context Menu Handlers

        /// <summary>
        /// Opening on the tree itself, outside any row: the view model sets the Paste item's
        /// visibility before the menu is shown.
        /// </summary>
        private void functionsTree_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = (FunctionsListUserControlViewModel)DataContext;
            viewModel.SetPasteMenuVisibility();
        }

        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // The row menu opens only for right clicks that land on a TextBlock in the row; any
            // other source is marked handled at the else branch, which suppresses the menu.
            if (e.OriginalSource.GetType() == typeof(TextBlock))
            {
                FunctionsListUserControlViewModel viewModel = (FunctionsListUserControlViewModel)DataContext;
                viewModel.SetPasteMenuVisibility();

                TreeListViewItemV2 tvItem = sender as TreeListViewItemV2;

                if (tvItem != null)
                {
                    // Selects the right-clicked row before its menu appears.
                    tvItem.IsSelected = true;

                    ContextMenu contextMenu = tvItem.ContextMenu;
                    // The menu is placed from the cursor position, the menu's current width and
                    // the tree's width.
                    contextMenu.VerticalOffset = 6;

                    double adjustedHorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, contextMenu.ActualWidth, functionsTree.ActualWidth, 19);
                    // The offset is assigned only when it differs, so the debug entry records real
                    // repositions only.
                    if (contextMenu.HorizontalOffset != adjustedHorizontalOffset)
                    {
                        _logger.Debug($"ContextMenu repositioned from {contextMenu.HorizontalOffset} to {adjustedHorizontalOffset}.");
                        contextMenu.HorizontalOffset = adjustedHorizontalOffset;
                    }
                }
            }
            else
            {
                e.Handled = true;
            }
        }
        #endregion

        #region Drag and Drop

        /// <summary>
        /// Press position relative to the root element, because GetPosition is given null; moves
        /// are measured from this point the same way.
        /// </summary>
        private Point startPoint;
        /// <summary>
        /// The preview line currently in the adorner layer, or null when none is shown.
        /// </summary>
        private DropPreviewLineAdorner _previousDropPreviewLine;

        /// <summary>
        /// Record the location of the mouse when pressing the left button.
        /// </summary>
        private void functionsTree_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            startPoint = e.GetPosition(null);
        }


        /// <summary>
        /// Perform drag movement operation
        /// </summary>
        private void functionsTree_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            //If the left mouse button is used to press
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point mousePos = e.GetPosition(null);
                Vector diff = startPoint - mousePos;

                // Movement within the system drag thresholds on both axes is not a drag. For
                // example, with both thresholds at 4 a difference of (3, -2) returns here, while
                // (5, 0) continues.
                if (Math.Abs(diff.X) <= SystemParameters.MinimumHorizontalDragDistance &&
                    Math.Abs(diff.Y) <= SystemParameters.MinimumVerticalDragDistance)
                    return;

                TreeView treeView = sender as TreeView;
                // Walks up the visual tree from the element under the cursor to the row container
                // that holds it.
                TreeListViewItemV2 treeViewItem = FindAncestor<TreeListViewItemV2>((DependencyObject)e.OriginalSource);
                if (treeViewItem != null)
                {
                    // Passing by ref may replace treeViewItem with the enclosing function row when
                    // the cursor is on a parameter row.
                    LeapFunctionModel dropLocationItem = GetDropLocationItem(ref treeViewItem);
                    if (treeView == null || treeViewItem == null)
                        return;

                    // The dragged item is the tree's selected item, not the row under the cursor.
                    LeapFunctionModel itemBeingDragged = treeView.SelectedItem as LeapFunctionModel;
                    // CanMoveItem rejects the selected row itself, so the drag begins only once
                    // the cursor is over a different function row.
                    if (CanMoveItem(itemBeingDragged, dropLocationItem))
                    {
                        DataObject dragData = new DataObject(itemBeingDragged);
                        // DoDragDrop does not return until the drop completes or is cancelled.
                        DragDrop.DoDragDrop(treeViewItem, dragData, DragDropEffects.Move);
                    }
                }
            }
        }

        /// <summary>
        /// Check if items can be moved
        /// </summary>
        private bool CanMoveItem(LeapFunctionModel source, LeapFunctionModel target)
        {
            // A null source or target covers a missing selection, a drag that carries no function,
            // and a row whose header is not a function.
            if (source == null || target == null)
            {
                return false;
            }

            // LeapFunctionModel does not overload ==, so this is a reference comparison: the same
            // instance cannot be dropped onto itself.
            if (source == target)
            {
                //Myself can't not do any operation
                return false;
            }
            return true;
        }

        /// <summary>
        /// Called repeatedly while data is dragged over the tree. It sets the allowed effect and
        /// redraws the before/after preview line for the row under the cursor.
        /// </summary>
        private void functionsTree_DragOver(object sender, DragEventArgs e)
        {
            TreeView treeView = sender as TreeView;
            Point dropPoint = e.GetPosition(treeView);
            // Hit-testing at the drag point finds the element under it; empty space or a spot
            // outside any row returns early and leaves Effects and the preview unchanged.
            IInputElement inputElement = treeView.InputHitTest(dropPoint);
            if (inputElement == null)
            {
                return;
            }
            TreeListViewItemV2 tvi = FindAncestor<TreeListViewItemV2>((DependencyObject)inputElement);
            if (tvi == null)
            {
                return;
            }

            LeapFunctionModel itemBeingDragged = e.Data.GetData(typeof(LeapFunctionModel)) as LeapFunctionModel;
            LeapFunctionModel dropLocationItem = GetDropLocationItem(ref tvi);
            // A refused target shows the no-drop cursor and clears any preview line left from an
            // earlier row.
            if (!CanMoveItem(itemBeingDragged, dropLocationItem))
            {
                ClearPreviousDropPreviewLine();
                e.Effects = DragDropEffects.None;
                return;
            }

            e.Effects = DragDropEffects.Move;

            // Whether the line goes above or below the row depends on which half of the row's
            // header the cursor is in.
            InsertLocationMode insertLocationMode = GetInsertLocationMode(tvi, dropPoint);
            DropPreviewLineAdorner dropPreviewLine = new DropPreviewLineAdorner(tvi, insertLocationMode);

            // A new adorner is built on every DragOver call. It is added to the layer first, the
            // old one is removed, and then the new one is stored.
            if (_previousDropPreviewLine == null || _previousDropPreviewLine != dropPreviewLine)
            {
                AdornerLayer layer = AdornerLayer.GetAdornerLayer(tvi);
                layer.Add(dropPreviewLine);

                ClearPreviousDropPreviewLine();

                _previousDropPreviewLine = dropPreviewLine;
            }
        }

        /// <summary>
        /// Completes a move when the dropped data carries a function. It resolves the target row,
        /// decides before or after, and reorders through MoveItem.
        /// </summary>
        private void functionsTree_Drop(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(typeof(LeapFunctionModel)))
            {
                LeapFunctionModel itemBeingDragged = e.Data.GetData(typeof(LeapFunctionModel)) as LeapFunctionModel;
                TreeListViewItemV2 tvi = FindAncestor<TreeListViewItemV2>((DependencyObject)e.OriginalSource);
                // No row under the drop point, for example empty space in the tree.
                if (tvi == null)
                {
                    // A drop below the bottom edge of the last top-level row is treated as a drop
                    // on that row. With one or zero items, such a drop is ignored.
                    if (functionsTree.Items.Count > 1)
                    {
                        // Container of the last top-level item; its top-left corner is converted
                        // into tree coordinates.
                        TreeListViewItemV2 lastNode = (TreeListViewItemV2)functionsTree.ItemContainerGenerator.ContainerFromIndex(functionsTree.Items.Count - 1);
                        Point p = lastNode.TransformToAncestor(functionsTree).Transform(new Point(0, 0));
                        // ActualHeight includes expanded child rows. For example, a last row at
                        // Y=200 with height 60 takes drops only below Y=260.
                        if (e.GetPosition(functionsTree).Y > p.Y + lastNode.ActualHeight)
                        {
                            tvi = lastNode;
                        }
                        else
                        {
                            return;
                        }
                    }
                    else
                    {
                        return;
                    }
                }

                // Here tvi is either the row hit by the drop or the last row taken above.
                if (tvi != null)
                {
                    LeapFunctionModel dropLocationItem = GetDropLocationItem(ref tvi);
                    if (CanMoveItem(itemBeingDragged, dropLocationItem))
                    {
                        Point newPoint = e.GetPosition(functionsTree);
                        // The cursor is measured against the resolved function row, which may be
                        // the parent of the row that was hit.
                        InsertLocationMode insertLocationMode = GetInsertLocationMode(tvi, newPoint);
                        MoveItem(itemBeingDragged, dropLocationItem, insertLocationMode);
                    }
                }
            }

            // Removes the preview line after a drop that was handled, refused, or carried no
            // function.
            ClearPreviousDropPreviewLine();
        }

        /// <param name="itemBeingDragged">Drag the item being dragged</param>
        /// <param name="dropLocationItem">Target location item</param>
        /// <param name="insertLocationMode">target before or after</param>
        private void MoveItem(LeapFunctionModel itemBeingDragged,
            LeapFunctionModel dropLocationItem,
            InsertLocationMode insertLocationMode)
        {
            // Positions are looked up in the view model's Calculations, so the tree's order
            // follows that collection.
            FunctionsListUserControlViewModel viewModel = this.DataContext as FunctionsListUserControlViewModel;
            int originalPosition = viewModel.Calculations.IndexOf(itemBeingDragged);
            int insertPosition = viewModel.Calculations.IndexOf(dropLocationItem);
            bool insertAfter = insertLocationMode == InsertLocationMode.after;
            // Converts "before or after the target" into the index that Move expects.
            insertPosition = AdjustInsertPosition(originalPosition, insertPosition, insertAfter);

            viewModel.Calculations.Move(originalPosition, insertPosition);
            // Called after the move, so it sees the new sequence.
            viewModel.UpdateOrders();
        }

        /// <param name="originalPosition">drag and drop </param>
        /// <param name="insertPosition">target location</param>
        /// <param name="insertAfter">true if need insert after target location. Otherwise false.</param>
        private int AdjustInsertPosition(int originalPosition, int insertPosition, bool insertAfter)
        {
            // Move removes the item first, which shifts every later index down by one. For
            // example, with [A,B,C,D,E], dragging B (1) before E (4) gives 3, and Move(1,3) yields
            // [A,C,D,B,E]; after E gives 4, which yields [A,C,D,E,B]. Dragging E (4) before B (1)
            // keeps 1, which yields [A,E,B,C,D].
            if (originalPosition < insertPosition)
            {
                --insertPosition;
            }
            if (insertAfter)
            {
                ++insertPosition;
            }
            return insertPosition;
        }

        /// <summary>
        /// The row container is replaced through ref, so callers measure and compare against the
        /// function row rather than the parameter row that was hit.
        /// </summary>
        private LeapFunctionModel GetDropLocationItem(ref TreeListViewItemV2 treeViewItem)
        {
            // Exact type check: only a header of type LeapFunctionParameterModel is redirected to
            // its enclosing function row.
            if (treeViewItem.Header.GetType() == typeof(LeapFunctionParameterModel))
            {
                treeViewItem = GetSelectedTreeViewItemParent(treeViewItem);
            }
            // Returns null for any header that is not a function, which CanMoveItem then rejects.
            return treeViewItem.Header as LeapFunctionModel;
        }

        /// <summary>
        /// Gets the position of the move.
        /// Divide the current element area into two areas according to the Y axis, 
        /// the upper area is the front insertion, 
        /// and the lower area is the rear insertion.
        /// </summary>
        private InsertLocationMode GetInsertLocationMode(TreeListViewItemV2 treeViewItem, Point mousePos)
        {
            //transform item position to treeview point position
            Point itemPos = treeViewItem.TransformToAncestor(functionsTree).Transform(new Point(0, 0));

            // Only the header height is used, so that an expanded row splits at the middle of its
            // own line. For example, a header at Y=100 with height 20 puts the split at 110, and a
            // cursor at 112 gives after.
            double itemHeight = this.GetTreeViewItemHeight(treeViewItem);
            double itemMiddleY = itemPos.Y + (itemHeight / 2);
            // A cursor exactly on the middle line counts as after.
            if (mousePos.Y >= itemMiddleY)
            {
                return InsertLocationMode.after;
            }
            return InsertLocationMode.before;
        }

        private double GetTreeViewItemHeight(TreeListViewItemV2 treeViewItem)
        {
            double height;
            // An expanded row's ActualHeight also covers its child rows, so the template's
            // PART_Header element gives the height of the row's own line.
            if (treeViewItem.IsExpanded)
            {
                height = (treeViewItem.Template.FindName("PART_Header", treeViewItem) as FrameworkElement).ActualHeight;
            }
            else
            {
                height = treeViewItem.ActualHeight;
            }
            return height;
        }

        /// <summary>
        /// Find the object of the specified type in the ancestor node of the dependent object
        /// </summary>
        private static T FindAncestor<T>(DependencyObject current)
            where T : DependencyObject
        {
            // The starting element is tested first, so it is returned itself when it already has
            // type T; the method returns null once the root is passed without a match.
            do
            {
                if (current is T)
                {
                    return (T)current;
                }
                current = VisualTreeHelper.GetParent(current);
            }
            while (current != null);
            return null;
        }

        public TreeListViewItemV2 GetSelectedTreeViewItemParent(TreeListViewItemV2 item)
        {
            // The walk starts at the item's visual parent, so the result is the nearest enclosing
            // row and never the item itself.
            DependencyObject parent = VisualTreeHelper.GetParent(item);
            while (!(parent is TreeListViewItemV2))
            {
                parent = VisualTreeHelper.GetParent(parent);
            }
            return parent as TreeListViewItemV2;
        }

        /// <summary>
        /// A left button release also clears any preview line that is still shown.
        /// </summary>
        private void functionsTree_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            ClearPreviousDropPreviewLine();
        }

        private void ClearPreviousDropPreviewLine()
        {
            if (_previousDropPreviewLine != null)
            {
                // The layer is looked up from the adorned row, because the row under the cursor
                // may have changed since the line was added.
                AdornerLayer layer = AdornerLayer.GetAdornerLayer(_previousDropPreviewLine.AdornedElement);
                layer.Remove(_previousDropPreviewLine);
                _previousDropPreviewLine = null;
            }
        }
        #endregion

        #region Toolbar Menu Event Handlers
        /// <summary>
        /// Each menu item's Tag carries the function for that row, and it is passed to the matching
        /// command.
        /// </summary>
        private void insertAsFieldMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(insertAsFieldMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.InsertAsFieldCommand, selectedFunction);
        }

        private void insertAsRichTextMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(insertAsRichTextMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.InsertAsRichTextCommand, selectedFunction);
        }

        private void insertAsCheckboxMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(insertAsCheckboxMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.InsertAsCheckboxCommand, selectedFunction);
        }

        private void insertAsIsEmptyMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(insertAsIsEmptyMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.InsertAsIsEmptyCommand, selectedFunction);
        }

        private void insertAsIsNotEmptyMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(insertAsIsNotEmptyMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.InsertAsIsNotEmptyCommand, selectedFunction);
        }

        private void copyMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            object tag = (sender as MenuItem).Tag;

            _logger.Debug($"Executing command for {nameof(copyMenu_Click)}.");
            // Copy and paste use the parameterless command overload, so no function is passed.
            ExecuteDataContextCommand(viewModel?.CopyCommand);
        }

        private void pasteMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;

            _logger.Debug($"Executing command for {nameof(pasteMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.PasteCommand);
        }

        private void duplicateMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedCondition = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(duplicateMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.DuplicateCommand, selectedCondition);
        }
        private void editMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(editMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.EditCommand, selectedFunction);
        }

        private void deleteMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedCondition = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(deleteMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.DeleteCommand, selectedCondition);
        }

        private void FindInDocumentMenu_Click(object sender, RoutedEventArgs e)
        {
            FunctionsListUserControlViewModel viewModel = DataContext as FunctionsListUserControlViewModel;
            LeapFunctionModel selectedFunction = ((sender as MenuItem).Tag as LeapFunctionModel);

            _logger.Debug($"Executing command for {nameof(FindInDocumentMenu_Click)}.");
            ExecuteDataContextCommand(viewModel?.FindInDocumentCommand, selectedFunction);
        }

        /// <summary>
        /// Runs a command that takes a function and logs any exception with the DataContext, the
        /// command and the function. If DataContext is not the view model, the null-conditional
        /// passes a null command, and the resulting exception is caught and logged here.
        /// </summary>
        private void ExecuteDataContextCommand(Prism.Commands.DelegateCommand<LeapFunctionModel> command, LeapFunctionModel selectedFunction)
        {
            try
            {
                command.Execute(selectedFunction);
            }
            catch (Exception ex)
            {
                _logger.ForContext("DataContext", DataContext)
                    .ForContext("Command", command)
                    .ForContext("SelectedFunction", selectedFunction)
                    .Error(ex, "Failed to execute command.");
            }
        }

        /// <summary>
        /// Parameterless variant for the copy and paste commands, with the same catch-and-log
        /// behaviour.
        /// </summary>
        private void ExecuteDataContextCommand(Prism.Commands.DelegateCommand command)
        {
            try
            {
                command.Execute();
            }
            catch (Exception ex)
            {
                _logger.ForContext("DataContext", DataContext)
                    .ForContext("Command", command)
                    .Error(ex, "Failed to execute command.");
            }
        }
        #endregion
    }

    /// <summary>
    /// Routed event arguments that carry the function a routed event refers to.
    /// </summary>
    public class FunctionListEventArgs : RoutedEventArgs
    {
        public FunctionListEventArgs(RoutedEvent routedEvent)
            : base(routedEvent)
        {
        }
        public LeapFunctionModel SelectedFunction { get; set; }
    }
}
