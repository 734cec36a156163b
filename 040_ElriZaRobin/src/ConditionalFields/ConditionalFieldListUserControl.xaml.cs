/*
 * Code-behind for a tree list of conditional fields and their conditional values. It sends
 * selection, context-menu and Delete-key events on to the view model and reorders items by drag
 * and drop. A drag starts from a handle image whose Tag holds the item. DragOver checks the
 * hovered target and shows a preview-line adorner above or below that row. Drop finds the same
 * target again and moves the item inside its own collection. It then saves the parent field (for
 * values) or renumbers the field orders (for fields). The view model cached on Loaded and the
 * current adorner are shared across the handlers.
 */
using ElriZa.Robin.Common;
using ElriZa.Robin.CustomTreeListView;
using ElriZa.Robin.Utility;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace ElriZa.Robin.ConditionalFields

{
    /// <summary>
    /// Interaction logic for ConditionalFieldListUserControl.xaml
    /// </summary>
    public partial class ConditionalFieldListUserControl : UserControl
    {
        /// <summary>
        /// View model cached in UserControl_Loaded; it stays null until then, or if DataContext is
        /// another type, and only the SelectedItemChanged handler checks for that.
        /// </summary>
        ConditionalFieldListUserControlViewModel _dataContext;
        #region CondFields TreeView/Drag & Drop
        /// <summary>
        /// Mouse position at the moment the drag handle was pressed, taken relative to the root
        /// element, so that PreviewMouseMove can measure how far the pointer has travelled.
        /// </summary>
        Point _startPoint;
        /// <summary>
        /// Model object (field or value) read from the pressed handle's Tag; it becomes the payload
        /// of the DataObject when a drag actually starts.
        /// </summary>
        object _draggedItem;
        /// <summary>
        /// Adorner currently drawn as the drop indicator; it is kept so that it can be removed when
        /// a new line replaces it, when the target is invalid, or after the drop.
        /// </summary>
        DropPreviewLineAdorner _previousDropPreviewLine;
        #endregion
        public ConditionalFieldListUserControl()
        {
            InitializeComponent();
        }

        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // A plain cast with "as", so a DataContext of another type leaves the field null
            // instead of throwing.
            _dataContext = DataContext as ConditionalFieldListUserControlViewModel;
        }

        private void addConditionalValueButton_Click(object sender, RoutedEventArgs e)
        {
            // Walks up from the clicked element to the tree row that contains the button, so that
            // row's bound model can be read.
            var setting = VisualUpwardSearch(e.OriginalSource as DependencyObject);
            if (setting != null)
            {
                var condField = setting.DataContext as ConditionalFieldModel;
                if (condField != null)
                {
                    // Changes the selection only when the selected value does not already belong
                    // to this field. The field's first value is selected if it has one, otherwise
                    // the field itself.
                    if(_dataContext?.SelectedConditionalValue?.Parent != condField)
                    {
                        if(condField.ConditionalValueModels.Count > 0)
                        {
                            _dataContext.SelectedItem = condField.ConditionalValueModels[0];
                        }
                        else
                        {
                            _dataContext.SelectedItem = condField;
                        }
                       
                    }
                }
            }
        }

        static TreeListViewItemV2 VisualUpwardSearch(DependencyObject source)
        {
            // Climbs the visual tree one parent at a time and stops at the first
            // TreeListViewItemV2, or at null when none contains the source.
            while (source != null && !(source is TreeListViewItemV2))
                source = VisualTreeHelper.GetParent(source);

            return source as TreeListViewItemV2;
        }

        private void conditionalFieldsTreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            if (_dataContext != null)
            {
                // Tree selection is pushed one way into the view model, whether the new item is a
                // field or a value.
                _dataContext.SelectedItem = e.NewValue;
            }
        }

        private void conditionalFieldsTreeView_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (_dataContext.EditMode)
            {
                // In edit mode the double-click is marked handled in the preview phase, so the
                // tree and its rows never see it.
                e.Handled = true;
            }         
        }

        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // The menu opens only when the right-click lands on a TextBlock; any other source sets
            // Handled and suppresses the menu.
            if (e.OriginalSource.GetType() == typeof(TextBlock))
            {
                var treeViewItem = sender as TreeListViewItemV2;
                var treeViewItemContextMenu = treeViewItem.ContextMenu;
                treeViewItemContextMenu.VerticalOffset = 6;
                // The horizontal offset is computed from the cursor X, the menu width and the tree
                // width by ContextMenuHelper, so the menu placement follows the click point.
                treeViewItemContextMenu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, treeViewItemContextMenu.ActualWidth, conditionalFieldsTreeView.ActualWidth, 19);

                var condField = treeViewItem.DataContext as ConditionalFieldModel;
                if (condField != null)
                {
                    // Before the menu shows, the view model adjusts which menu entries are visible
                    // according to whether the row is a field or a value.
                    _dataContext.SetReinsertFieldMenuVisibility(condField);
                }
                else
                {
                    var condFieldValue = treeViewItem.DataContext as ConditionalValueModel;
                    if(condFieldValue != null)
                    {
                        _dataContext.SetEmptyStateContextMenuItems(condFieldValue);
                    }                   
                }
            }
            else
            {
                e.Handled = true;
            }
        }
        private void conditionalFieldsTreeView_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Delete removes the selected item only outside edit mode, so pressing Delete while
            // editing does not delete a tree item.
            if(e.Key == Key.Delete && _dataContext.EditMode == false)
            {
                _dataContext.DeleteSelectedItem();
            }          
        }

        #region Drag & Drop
        //Event for treeviewitem "less" Drag & Drop
        private void dragHandle_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var image = sender as Image;
            // The handle image carries the model in its Tag, so a drag starts from the handle
            // rather than from the whole tree row.
            _draggedItem = image.Tag;
            _startPoint = e.GetPosition(null);
        }  

        private void dragHandle_PreviewMouseMove(object sender, MouseEventArgs e)
        {                            
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point position = e.GetPosition(null);
                Vector diff = _startPoint - position;
                // The drag begins only once the pointer has moved beyond the system minimum drag
                // distance on either axis, which keeps an ordinary click on the handle from
                // starting a drag.
                if (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance || Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    var treeViewItem = AncestorUtils.FindAncestor<TreeListViewItemV2>((DependencyObject)e.OriginalSource);
                    if (treeViewItem != null)
                    {
                        // The row under the pointer gives the drop target through its Header. The
                        // drag starts only when CanMoveItem accepts that pair.
                        var dropLocationItem = GetDropLocationItem(ref treeViewItem);
                        if (_draggedItem == null || treeViewItem == null)
                            return;

                        if (CanMoveItem(_draggedItem, dropLocationItem))
                        {
                            DataObject obj = new DataObject(_draggedItem);
                            // DoDragDrop blocks until the drop completes or is cancelled, and the
                            // tree's DragOver and Drop handlers run during that call.
                            DragDrop.DoDragDrop(treeViewItem, obj, DragDropEffects.Move);
                        }                      
                    }
                }
            }
        }

        private object GetDropLocationItem(ref TreeListViewItemV2 treeViewItem)
        {
            // The row's Header is the bound model object, so targets are compared as models, not
            // as containers.
            var headerItemTag = treeViewItem.Header;
            return headerItemTag;
        }

        private bool CanMoveItem(object source, object target)
        {
            // A move is allowed only between two distinct items of the same type. Fields may move
            // among fields. Values may move only within their own parent, and never onto a value
            // marked IsSpecialTestString.
            if (source != null && target != null && source != target && source.GetType() == target.GetType() && (source.GetType() == typeof(ConditionalFieldModel) || (source.GetType() == typeof(ConditionalValueModel) && ((ConditionalValueModel)source).Parent == ((ConditionalValueModel)target).Parent && ((ConditionalValueModel)target).IsSpecialTestString == false)))
            {
                // A field's last value when it is an Else is pinned: it cannot be dragged and
                // cannot be a drop target, so it stays at the end.
                if (IsLastElseCondition(source) || IsLastElseCondition(target))
                {
                    return false;
                }
                return true;
            }
            else
            {
                return false;
            }                      
        }

        private bool IsLastElseCondition(object item)
        {
            var condFieldValue = item as ConditionalValueModel;
            if (condFieldValue != null)
            {
                var condField = condFieldValue.Parent;
                if (condField != null)
                {
                    // True only for the item at the final index whose type is Else; an Else at any
                    // other position returns false.
                    if(condField.ConditionalValueModels.IndexOf(condFieldValue) == condField.ConditionalValueModels.Count - 1 && condFieldValue.ConditionalValueType == ConditionalValueTypes.Else)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        private void conditionalFieldsTreeView_DragOver(object sender, DragEventArgs e)
        {
            TreeListViewV2 treeView = sender as TreeListViewV2;
            Point pt = e.GetPosition(treeView);
            IInputElement inputElement = treeView.InputHitTest(pt);
            
            // Returns without changing Effects when the point hits nothing in the tree.
            if (inputElement == null)
            {
                return;
            }

            var dataFormats = e.Data.GetFormats();

            if (dataFormats.Length == 0)
                return;

            var treeViewItem = AncestorUtils.FindAncestor<TreeListViewItemV2>((DependencyObject)inputElement);
            // The payload is read with the first format the data object reports, which is the
            // model passed to DataObject when the drag started.
            var dragItem = e.Data.GetData(dataFormats[0]);
            if (treeViewItem == null)
            {
                // When the pointer is not over a row, the target may still be the last row, so
                // items can be dropped at the end of the list.
                treeViewItem = GetLastTreeViewItem(dragItem, e);

                if (treeViewItem == null)
                {
                    return;
                }
            }

            var dropLocationItem = GetDropLocationItem(ref treeViewItem);
            var insertMode = GetInsertLocationMode(treeViewItem, pt);

            // only considering ordinary items for first, else items are excluded from this feature
            // below calculation for original insert index and drop location insert index will be the same if we dragged from up to down but insert before or from down to up and insert after
            if (!CanMoveItem(dragItem, dropLocationItem) || IsSamePosition(dragItem, dropLocationItem, insertMode))
            {
                ClearPreviousDropPreviewLine();
                e.Effects = DragDropEffects.None;
                return;
            }

            // A valid target shows the Move cursor. Invalid or no-op targets fall into the branch
            // above, which also removes the old line.
            e.Effects = DragDropEffects.Move;

            UIElement adornedElement = treeViewItem;

            var newPreviewLine = new DropPreviewLineAdorner(adornedElement, insertMode);

            if (_previousDropPreviewLine == null || _previousDropPreviewLine != newPreviewLine)
            {
                var adornerLayer = AdornerLayer.GetAdornerLayer(adornedElement);
                // The new line is added before the old one is removed, and the field then points
                // at the new adorner.
                adornerLayer.Add(newPreviewLine);
                ClearPreviousDropPreviewLine();
                _previousDropPreviewLine = newPreviewLine;
            }
        }

        private InsertLocationMode GetInsertLocationMode(TreeListViewItemV2 treeViewItem, Point mousePos)
        {
            // Get position of the hovering TreeViewItem header
            var treeViewItemPos = treeViewItem.TransformToAncestor(conditionalFieldsTreeView).Transform(new Point(0, 0));
            double treeViewItemHeight = GetTreeViewItemHeight(treeViewItem);

            // The row is split at half its header height. Example: a row at Y=40 with a 20-pixel
            // header gives a threshold of 50; a pointer at Y=55 means after, and at Y=45 before.
            double threshold = treeViewItemPos.Y + treeViewItemHeight/2; // Half treeviewitem.

            if (mousePos.Y >= threshold)
            {
                return InsertLocationMode.after;
            }
            else
            {
                return InsertLocationMode.before;
            }
        }

        private double GetTreeViewItemHeight(TreeListViewItemV2 treeViewItem)
        {
            double treeViewItemHeight;
            

            if (treeViewItem.IsExpanded)
            {
                // For an expanded row, ActualHeight would include its child rows, so only the
                // PART_Header height is used; collapsed rows use their full height.
                treeViewItemHeight = (treeViewItem.Template.FindName("PART_Header", treeViewItem) as FrameworkElement).ActualHeight;
            }
            else
            {
                treeViewItemHeight = treeViewItem.ActualHeight;
            }

            return treeViewItemHeight;
        }

        private void ClearPreviousDropPreviewLine()
        {
            if (_previousDropPreviewLine != null)
            {
                // The adorner is removed from the layer of its own adorned element, which may
                // differ from the row currently hovered.
                var adornerLayer = AdornerLayer.GetAdornerLayer(_previousDropPreviewLine.AdornedElement);
                adornerLayer.Remove(_previousDropPreviewLine);
                _previousDropPreviewLine = null;
            }
        }

        private void conditionalFieldsTreeView_Drop(object sender, DragEventArgs e)
        {
            var dataFormats = e.Data.GetFormats();

            if (dataFormats.Length != 0)
            {
                var itemBeingDragged = e.Data.GetData(dataFormats[0]);
                // Drop finds the target again from the event source instead of reusing DragOver's
                // result, and repeats the CanMoveItem check before moving.
                var treeViewItem = AncestorUtils.FindAncestor<TreeListViewItemV2>((DependencyObject)e.OriginalSource);

                if (treeViewItem == null)
                {
                    treeViewItem = GetLastTreeViewItem(itemBeingDragged, e);
                }

                if (treeViewItem != null)
                {
                    var dropLocationItem = GetDropLocationItem(ref treeViewItem);

                    if (dropLocationItem != null && CanMoveItem(itemBeingDragged, dropLocationItem))
                    {
                        Point pt = e.GetPosition(conditionalFieldsTreeView);
                        var insertMode = GetInsertLocationMode(treeViewItem, pt);
                        MoveItem(itemBeingDragged, dropLocationItem, insertMode);
                    }
                }
            }
            // Runs whether or not a move happened, so no preview line is left after a drop.
            ClearPreviousDropPreviewLine();
        }

        private TreeListViewItemV2 GetLastTreeViewItem(object itemBeingDragged, DragEventArgs e)
        {
            // drag and drop events are fired only when mouse is over the TreeViewItem or nearby, so get last item (name or condVal) and and move to end only when drop arrived there
            TreeListViewItemV2 treeViewItem = null;
            // Fields can be dropped at the end only when the tree has more than one top-level
            // item, and only when the pointer is below the bottom edge of the last container.
            if (itemBeingDragged.GetType() == typeof(ConditionalFieldModel))
            {
                //move field to end
                if (conditionalFieldsTreeView.Items.Count > 1)
                {
                    var lastTreeViewItem = (TreeListViewItemV2)conditionalFieldsTreeView.ItemContainerGenerator.ContainerFromIndex(conditionalFieldsTreeView.Items.Count - 1);
                    var treeViewItemPosLastItem = lastTreeViewItem.TransformToAncestor(conditionalFieldsTreeView).Transform(new Point(0, 0));
                    Point dropPoint = e.GetPosition(conditionalFieldsTreeView);
                    if (dropPoint.Y > treeViewItemPosLastItem.Y + lastTreeViewItem.ActualHeight)
                    {
                        treeViewItem = lastTreeViewItem;
                    }
                }
            }
            else if (itemBeingDragged is ConditionalValueModel)
            {
                //move condValues to end
                var condField = ((ConditionalValueModel)itemBeingDragged).Parent;
                // Values can be dropped at the end this way only when their parent is the last
                // field. The target is that field's last child row once the pointer is below its
                // top edge; otherwise null is returned.
                if (_dataContext.ConditionalFields.IndexOf(condField) == _dataContext.ConditionalFields.Count - 1)
                {
                    var setting = (TreeListViewItemV2)conditionalFieldsTreeView.ItemContainerGenerator.ContainerFromItem(condField);
                    var lastTreeViewItem = (TreeListViewItemV2)setting.ItemContainerGenerator.ContainerFromIndex(setting.Items.Count - 1);

                    var treeViewItemPosLastItem = lastTreeViewItem.TransformToAncestor(conditionalFieldsTreeView).Transform(new Point(0, 0));
                    Point dropPoint = e.GetPosition(conditionalFieldsTreeView);
                    if (dropPoint.Y > treeViewItemPosLastItem.Y)
                    {
                        treeViewItem = lastTreeViewItem;
                    }
                }
            }
            return treeViewItem;
        }

        private void MoveItem(object itemBeingDragged, object dropLocationItem, InsertLocationMode insertLocationMode)
        {
            if (itemBeingDragged.GetType() == typeof(ConditionalValueModel))
            {
                var condFieldValue = itemBeingDragged as ConditionalValueModel;
                var dropTarget = dropLocationItem as ConditionalValueModel;
                var condField = condFieldValue.Parent;
                int originalInsertIndex = condField.ConditionalValueModels.IndexOf(condFieldValue);
                int targetInsertIndex = condField.ConditionalValueModels.IndexOf(dropTarget);
                var insertAfter = insertLocationMode == InsertLocationMode.after;
                // The hovered index becomes a Move destination index. Value moves then recolour
                // the tags and save the parent field; field moves renumber the orders.
                targetInsertIndex = AdjustInsertPosition(originalInsertIndex, targetInsertIndex, insertAfter);

                condField.ConditionalValueModels.Move(originalInsertIndex, targetInsertIndex);

                condField.UpdateTagColors();
                _dataContext.SaveConditionalField(condField);
            }
            else
            {
                if (itemBeingDragged.GetType() == typeof(ConditionalFieldModel))
                {
                    var condField = itemBeingDragged as ConditionalFieldModel;
                    var dropTarget = dropLocationItem as ConditionalFieldModel;
                    int originalInsertIndex = _dataContext.ConditionalFields.IndexOf(condField);
                    int targetInsertIndex = _dataContext.ConditionalFields.IndexOf(dropTarget);
                    var insertAfter = insertLocationMode == InsertLocationMode.after;
                    targetInsertIndex = AdjustInsertPosition(originalInsertIndex, targetInsertIndex, insertAfter);

                    _dataContext.ConditionalFields.Move(originalInsertIndex, targetInsertIndex);
                    _dataContext.UpdateOrders();
                }
            }
        }

        /// <summary>
        /// Uses the same index arithmetic as MoveItem, so DragOver can hide the preview line for
        /// drops that would leave the order unchanged.
        /// </summary>
        private bool IsSamePosition(object itemBeingDragged, object dropLocationItem, InsertLocationMode insertLocationMode)
        {
            if (itemBeingDragged.GetType() == typeof(ConditionalValueModel))
            {
                var condFieldValue = itemBeingDragged as ConditionalValueModel;
                var dropTarget = dropLocationItem as ConditionalValueModel;
                var condField = condFieldValue.Parent;
                int originalInsertIndex = condField.ConditionalValueModels.IndexOf(condFieldValue);
                int targetInsertIndex = condField.ConditionalValueModels.IndexOf(dropTarget);
                var insertAfter = insertLocationMode == InsertLocationMode.after;
                targetInsertIndex = AdjustInsertPosition(originalInsertIndex, targetInsertIndex, insertAfter);
                // Example: in [A,B,C], dragging B (1) before C (2) gives 2-1=1, the same index, so
                // no line is shown.
                return originalInsertIndex == targetInsertIndex;
            }
            else
            {
                var condField = itemBeingDragged as ConditionalFieldModel;
                var dropTarget = dropLocationItem as ConditionalFieldModel;
                int originalInsertIndex = _dataContext.ConditionalFields.IndexOf(condField);
                int targetInsertIndex = _dataContext.ConditionalFields.IndexOf(dropTarget);
                var insertAfter = insertLocationMode == InsertLocationMode.after;
                targetInsertIndex = AdjustInsertPosition(originalInsertIndex, targetInsertIndex, insertAfter);
                return originalInsertIndex == targetInsertIndex;
            }
        }

        /// <summary>
        /// Converts a hovered index into an index for Move, which first removes the item. Example
        /// with [A,B,C,D]: A (0) before C (2) gives 1, so Move(0,1) yields [B,A,C,D]. After C gives
        /// 2, which yields [B,C,A,D]. D (3) before B (1) stays 1, which yields [A,D,B,C].
        /// </summary>
        private int AdjustInsertPosition(int originalPosition, int insertPosition, bool insertAfter)
        {
            if (originalPosition < insertPosition)
            {
                // When the item comes from above the target, its removal shifts the target up by
                // one, and this step compensates for that.
                insertPosition--;
            }

            if (insertAfter == true)
            {
                // Dropping in the lower half of the row places the item after it, which is one
                // index further.
                insertPosition++;
            }

            return insertPosition;
        }
        #endregion
    }
}
