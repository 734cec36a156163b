/*
 * Code-behind for a tree of group and ask items that lets the user reorder and regroup them by
 * drag and drop, and that forwards clicks and keys to the view model. A press records the start
 * point, a mouse move past the system drag distance starts a drag of the tree's selected item,
 * DragOver validates the target and draws a preview line, and Drop works out the insert position
 * and calls MoveItem to change the view model's collections. The view model field is captured on
 * Loaded and shared by all move, selection and command handlers, so they rely on Loaded having run
 * with a QuestionsListUserControlViewModel as DataContext. The preview adorner is kept in one
 * field so each new preview replaces the previous one.
 */
using ElriZa.Robin.CustomTreeListView;
using ElriZa.Robin.Utility;
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace ElriZa.Robin.Common.QuestionsList
{
    /// <summary>
    /// Interaction logic for QuestionsListUserControl.xaml
    /// </summary>
    public partial class QuestionsListUserControl : UserControl
    {
        /// <summary>
        /// TypeName values that the drag rules compare against to tell groups from asks; any other
        /// TypeName matches none of the MoveItem branches.
        /// </summary>
        private const string GROUPTYPE = "group";
        private const string ASKTYPE = "ask";
        /// <summary>
        /// Null until Loaded runs, or when DataContext is not the expected view model type;
        /// MoveItem and the item handlers dereference it without checking.
        /// </summary>
        private QuestionsListUserControlViewModel dataContext;
        /// <summary>
        /// Press position relative to the window root, saved on left button down so
        /// PreviewMouseMove can measure how far the pointer has travelled.
        /// </summary>
        private Point startPoint;
        /// <summary>
        /// The preview line currently shown in the adorner layer, or null when none is shown.
        /// </summary>
        private DropPreviewLineAdorner _previousDropPreviewLine;

        public QuestionsListUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The DataContext cast is done once here, so a DataContext that changes later is not
        /// picked up by this field.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            dataContext = DataContext as QuestionsListUserControlViewModel;
        }

        /// <summary>
        /// Preview (tunnelling) event, so the start point is recorded even when a child element
        /// handles the press.
        /// </summary>
        private void questionsTree_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            startPoint = e.GetPosition(null);
        }

        /// <summary>
        /// Starts a drag only while the left button is held and the pointer has moved further than
        /// the system minimum on either axis.
        /// </summary>
        private void questionsTree_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point mousePos = e.GetPosition(null);
                Vector diff = startPoint - mousePos;

                // Example: with a 4-pixel minimum, a move of 3 horizontally and 5 vertically
                // passes because the vertical distance exceeds the threshold.
                if (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance ||
                       Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    TreeListViewV2 tree = sender as TreeListViewV2;
                    TreeListViewItemV2 item = FindAncestor<TreeListViewItemV2>((DependencyObject)e.OriginalSource);
                    if (item != null)
                    {
                        LeapAskModel originalItem = item.Header as LeapAskModel;
                        if (tree == null || item == null)
                        {
                            return;
                        }

                        // The payload is the tree's selected item, not the row under the pointer;
                        // that row is only used as the target of the CanMoveItem check.
                        var source = tree.SelectedItem as LeapAskModel;
                        if (source == null)
                        {
                            return;
                        }

                        // DoDragDrop blocks until the drop completes or is cancelled; the data
                        // object wraps the model itself, so DragOver and Drop read it back by the
                        // LeapAskModel type.
                        if (this.CanMoveItem(source, originalItem))
                        {
                            DataObject data = new DataObject(source);
                            DragDrop.DoDragDrop(item, data, DragDropEffects.Move);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs repeatedly while the pointer moves over the tree; it hit-tests the pointer
        /// position, finds the row under it and shows where the item would land.
        /// </summary>
        private void questionsTree_DragOver(object sender, DragEventArgs e)
        {
            TreeListViewV2 tree = sender as TreeListViewV2;

            Point mousePos = e.GetPosition(tree);
            IInputElement elementAtMousePos = tree.InputHitTest(mousePos);

            if (elementAtMousePos == null) { return; }

            TreeListViewItemV2 treeViewItem = FindAncestor<TreeListViewItemV2>((DependencyObject)elementAtMousePos);
            if (treeViewItem == null) { return; }

            var itemBeingDragged = e.Data.GetData(typeof(LeapAskModel)) as LeapAskModel;

            LeapAskModel dropLocationItem = treeViewItem.Header as LeapAskModel;

            // For a rejected target the preview is removed and the cursor shows no drop, so an old
            // line does not stay on screen.
            if (itemBeingDragged == null || !this.CanMoveItem(itemBeingDragged, dropLocationItem))
            {
                this.ClearPreviousDropPreviewLine();
                e.Effects = DragDropEffects.None;
                return;
            }

            e.Effects = DragDropEffects.Move;

            // Uses the same zone logic as Drop, so the preview matches where the item will
            // actually be inserted.
            InsertLocationMode insertLocationMode = this.GetInsertLocationMode(treeViewItem, itemBeingDragged, mousePos);

            //adorner gets placed on item that it is get hovered and not on the item that we are dragging
            UIElement adornedElement = insertLocationMode == InsertLocationMode.inside ? treeViewItem.Template.FindName("PART_Header", treeViewItem) as FrameworkElement
                : treeViewItem;   


            // A new adorner is built on every DragOver call, so the check below passes whenever a
            // previous line exists and the preview is replaced each time.
            var dropPreviewLine = new DropPreviewLineAdorner(adornedElement, insertLocationMode);

            // The new line is added before the old one is removed, so a line stays visible
            // throughout the swap.
            if (this._previousDropPreviewLine == null || this._previousDropPreviewLine != dropPreviewLine)
            {
                AdornerLayer.GetAdornerLayer(adornedElement).Add(dropPreviewLine);
                this.ClearPreviousDropPreviewLine();
                this._previousDropPreviewLine = dropPreviewLine;
            }
        }

        /// <summary>
        /// Shared rule for starting a drag and for accepting a drop target: an item cannot be
        /// dropped on itself, and a group cannot be dropped on an ask nested inside a group,
        /// because groups only live at the root.
        /// </summary>
        private bool CanMoveItem(LeapAskModel source, LeapAskModel target)
        {
            if(source == target)
            {
                return false;
            }

            if(source.TypeName == GROUPTYPE && target.TypeName == ASKTYPE && target.Parent != null)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns before, after or inside by comparing the pointer's Y with the row's position and
        /// height in the tree's coordinates, so mousePos must be relative to the tree.
        /// </summary>
        private InsertLocationMode GetInsertLocationMode(TreeListViewItemV2 treeViewItem, LeapAskModel itemBeingDragged, Point mousePos)
        {
            Point treeViewItemPos = treeViewItem.TransformToAncestor(this.questionsTree).Transform(new Point(0, 0));
            LeapAskModel dropLocationItem = treeViewItem.Header as LeapAskModel;
            var actualHeight = GetTreeViewItemHeight(treeViewItem);

            // Only an ask over a group has an inside zone; every other pair is split into top and
            // bottom halves.
            if (itemBeingDragged.TypeName == ASKTYPE && dropLocationItem.TypeName == GROUPTYPE)
            {
                // Splits the row into a top band, a middle band and a bottom band, each outer band
                // one fifth of the height. Example: a row at Y=100 with height 40 gives a band of
                // 8, so top is 108 and bottom is 132; Y=120 is inside, Y=135 is after, Y=105 is
                // before.
                var quarter = actualHeight / 5;

                var topBoundary = (int)(treeViewItemPos.Y + quarter);
                var bottomBoundary = treeViewItemPos.Y + actualHeight - quarter;

                // Both comparisons are strict, so a pointer exactly on either boundary falls
                // through to before.
                if (mousePos.Y < bottomBoundary && mousePos.Y > topBoundary)
                {
                    return InsertLocationMode.inside;
                }
                else if (mousePos.Y > bottomBoundary)
                {
                    return InsertLocationMode.after;
                }
                else
                {
                    return InsertLocationMode.before;
                }
            }
            else
            {
                // Example: a row at Y=100 with height 40 has its middle at 120; Y=120 or more is
                // after, below that is before.
                var middle = treeViewItemPos.Y + (actualHeight / 2);

                if (mousePos.Y >= middle)
                {
                    return InsertLocationMode.after;
                }
                else
                {
                    return InsertLocationMode.before;
                }
            }
        }

        /// <summary>
        /// Returns the height used for the drop zones. For an expanded item only the PART_Header
        /// element is measured, so the zones cover the row itself and not the children shown below
        /// it.
        /// </summary>
        private double GetTreeViewItemHeight(TreeListViewItemV2 treeViewItem)
        {
            double height;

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
        /// Removes the preview from the adorner layer of the element it was attached to and resets
        /// the field; nothing happens when no preview is shown.
        /// </summary>
        private void ClearPreviousDropPreviewLine()
        {
            if (_previousDropPreviewLine != null)
            {
                AdornerLayer.GetAdornerLayer(_previousDropPreviewLine.AdornedElement).Remove(this._previousDropPreviewLine);
                this._previousDropPreviewLine = null;
            }
        }

        /// <summary>
        /// Drop handler: finds the target row, falls back to the last root row for drops in the
        /// empty area below the list, and then moves the item. The preview is cleared in every path
        /// except the early returns.
        /// </summary>
        private void questionsTree_Drop(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(typeof(LeapAskModel)))
            {
                var itemBeingDragged = e.Data.GetData(typeof(LeapAskModel)) as LeapAskModel;
                TreeListViewItemV2 targetItem = FindAncestor<TreeListViewItemV2>((DependencyObject)e.OriginalSource);

                if (targetItem == null)
                {
                    //case when we are dragged item on the empty holder below all questions
                    if (this.questionsTree.Items.Count > 1)
                    {
                        // The empty-area fallback is used only when the root has more than one
                        // item, and only when the pointer is below the bottom edge of the last
                        // root row's container.
                        TreeListViewItemV2 lastItem = (TreeListViewItemV2)this.questionsTree.ItemContainerGenerator.ContainerFromIndex(this.questionsTree.Items.Count - 1);
                        Point lastItemPosition = lastItem.TransformToAncestor(this.questionsTree).Transform(new Point(0, 0));
                        // A pointer below the last row always lands in its after zone, so the
                        // dropped item is placed at the end next to that row.
                        if (e.GetPosition(questionsTree).Y > lastItemPosition.Y + lastItem.ActualHeight)
                        {
                            targetItem = lastItem;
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

                var dropLocationItem = targetItem.Header as LeapAskModel;
                if (dropLocationItem != null)
                {
                    Point mousePos = e.GetPosition(questionsTree);
                    // The pointer is taken relative to questionsTree, which is the coordinate
                    // space GetInsertLocationMode expects.
                    var insertLocationMode = this.GetInsertLocationMode(targetItem, itemBeingDragged, mousePos);

                    this.MoveItem(itemBeingDragged, dropLocationItem, insertLocationMode);
                }
            }

            ClearPreviousDropPreviewLine();
        }

        /// <summary>
        /// Changes the view model's collections to match the drop, choosing a branch by the types
        /// of the dragged and target items and by their parents. Branches that change an ask's
        /// parent report it through UpdateAsk, and every branch that does not return early finishes
        /// by renumbering orders, selecting the moved item and expanding its new parent.
        /// </summary>
        private void MoveItem(LeapAskModel itemBeingDragged, LeapAskModel dropLocationItem, InsertLocationMode insertLocationMode)
        {
            //if hovered and dragged items are same - do nothing
            if (itemBeingDragged == dropLocationItem)
            {
                return;
            }

            //if dragged irem is group and dropping place is group useer moving group above or below given group, can be one level
            if (itemBeingDragged.TypeName == GROUPTYPE && dropLocationItem.TypeName == GROUPTYPE)
            {
                //should have same parent
                this.MoveOnTheSameLevelOnTheRoot(itemBeingDragged, dropLocationItem, insertLocationMode);
            }
            //if dragged irem group and item is ask, group can be moved over or after ask item, can be one level
            else if (itemBeingDragged.TypeName == GROUPTYPE && dropLocationItem.TypeName == ASKTYPE)
            {
                //should have same parent which is null, since group cannot be added to the ask
                if (dropLocationItem.Parent == null)
                {
                    // A group can only sit beside a root ask; when the target ask is nested, the
                    // method returns before UpdateOrders and nothing changes.
                    this.MoveOnTheSameLevelOnTheRoot(itemBeingDragged, dropLocationItem, insertLocationMode);
                }
                else
                {
                    return;
                }
            }
            //if dragged is ask and over is ask we are good both can have parents of have not and they should have the same one
            else if (itemBeingDragged.TypeName == ASKTYPE && dropLocationItem.TypeName == ASKTYPE)
            {
                //if both root they simply swap
                if (itemBeingDragged.Parent == null && dropLocationItem.Parent == null)
                {
                    // Two root asks are reordered inside the root collection without changing a
                    // parent, so UpdateAsk is not called.
                    this.MoveOnTheSameLevelOnTheRoot(itemBeingDragged, dropLocationItem, insertLocationMode);
                }
                //both have parent
                else if (itemBeingDragged.Parent != null && dropLocationItem.Parent != null)
                {
                    if (itemBeingDragged.Parent == dropLocationItem.Parent)
                    {
                        // Same group: reorder inside its GroupedAsks with the same index
                        // adjustment as at the root.
                        int oldIndex = dropLocationItem.Parent.GroupedAsks.IndexOf(itemBeingDragged);
                        int newIndex = dropLocationItem.Parent.GroupedAsks.IndexOf(dropLocationItem);
                        newIndex = this.AdjustInsertPosition(oldIndex, newIndex, insertLocationMode);
                        dropLocationItem.Parent.GroupedAsks.Move(oldIndex, newIndex);
                    }
                    //else we need to realocate ask from one group to another
                    else
                    {
                        // The target index is read from the destination group, which does not
                        // contain the dragged ask, so removing it from its old group does not
                        // shift this index.
                        int newIndex = dropLocationItem.Parent.GroupedAsks.IndexOf(dropLocationItem);
                        if (insertLocationMode == InsertLocationMode.after)
                        {
                            newIndex++;
                        }

                        //remove dragged ask from old group
                        itemBeingDragged.Parent.GroupedAsks.Remove(itemBeingDragged);
                        // The Parent reference and the group's collection are both updated, and
                        // UpdateAsk receives the new group's Id.
                        itemBeingDragged.Parent = dropLocationItem.Parent;
                        dropLocationItem.Parent.GroupedAsks.Insert(newIndex, itemBeingDragged);

                        this.dataContext.UpdateAsk(itemBeingDragged, dropLocationItem.Parent.Id);
                    }
                }
                //one has parent and one does not
                else if (itemBeingDragged.Parent == null && dropLocationItem.Parent != null)
                {
                    // The dragged root ask is not in the target group's list, so the index can be
                    // taken before it is removed from the root.
                    int newIndex = dropLocationItem.Parent.GroupedAsks.IndexOf(dropLocationItem);
                    if (insertLocationMode == InsertLocationMode.after)
                    {
                        newIndex++;
                    }

                    //remove dragged ask from the root
                    this.dataContext.Asks.Remove(itemBeingDragged);

                    // The ask leaves the root and becomes a child of the target's group.
                    itemBeingDragged.Parent = dropLocationItem.Parent;
                    dropLocationItem.Parent.GroupedAsks.Insert(newIndex, itemBeingDragged);

                    this.dataContext.UpdateAsk(itemBeingDragged, dropLocationItem.Parent.Id);
                }
                else if (itemBeingDragged.Parent != null && dropLocationItem.Parent == null)
                {
                    // The ask is removed from its group before the root index is read; the root
                    // list does not contain it, so the order does not affect the index.
                    itemBeingDragged.Parent.GroupedAsks.Remove(itemBeingDragged);
                    itemBeingDragged.Parent = null;

                    // The ask now sits at the root, and UpdateAsk receives string.Empty in place
                    // of a group Id.
                    int dropIndex = this.dataContext.Asks.IndexOf(dropLocationItem);

                    if (insertLocationMode == InsertLocationMode.after)
                    {
                        dropIndex++;
                    }
                    this.dataContext.Asks.Insert(dropIndex, itemBeingDragged);

                    this.dataContext.UpdateAsk(itemBeingDragged, string.Empty);
                }
            }
            //if dragged is ask and over is group move ask inside this group
            else if (itemBeingDragged.TypeName == ASKTYPE && dropLocationItem.TypeName == GROUPTYPE)
            {
                //remove from the old place, since the ask will be moved inside the group.
                if (itemBeingDragged.Parent != null)
                {
                    //remove ask from the parent group
                    itemBeingDragged.Parent.GroupedAsks.Remove(itemBeingDragged);
                }
                else
                {
                    // The ask is removed from the root before the target group's root index is
                    // read below. Example: Asks [X, G, Y], X dropped after G: removing X gives [G,
                    // Y], G is at 0, after makes it 1, and inserting gives [G, X, Y].
                    this.dataContext.Asks.Remove(itemBeingDragged);
                }

                //if insert inside
                if (insertLocationMode == InsertLocationMode.inside)
                {
                    // A group with no child collection gets one before the first ask is added.
                    if (dropLocationItem.GroupedAsks == null)
                    {
                        dropLocationItem.GroupedAsks = new ObservableCollection<LeapAskModel>();
                    }

                    itemBeingDragged.Parent = dropLocationItem;
                    dropLocationItem.GroupedAsks.Add(itemBeingDragged);

                    this.dataContext.UpdateAsk(itemBeingDragged, dropLocationItem.Id);
                }
                //if insert before or after
                else
                {
                    // The before and after zones of a group place the ask beside the group at the
                    // root, not inside it.
                    itemBeingDragged.Parent = null;

                    int dropIndex = this.dataContext.Asks.IndexOf(dropLocationItem);
                    if (insertLocationMode == InsertLocationMode.after)
                    {
                        dropIndex++;
                    }
                    this.dataContext.Asks.Insert(dropIndex, itemBeingDragged);

                    this.dataContext.UpdateAsk(itemBeingDragged, string.Empty);
                }
            }

            // Runs after every completed branch so that order values follow the new positions in
            // the collections.
            this.dataContext.UpdateOrders();

            // Selects the moved item and expands its new group so the item stays visible after the
            // drop.
            this.dataContext.SelectedAsk = itemBeingDragged;
            if (itemBeingDragged.Parent != null)
            {
                itemBeingDragged.Parent.IsExpanded = true;
            }
        }

        /// <summary>
        /// Reorders two items that are both in the view model's root Asks collection; both must be
        /// present there, as their indexes are passed to Move.
        /// </summary>
        private void MoveOnTheSameLevelOnTheRoot(LeapAskModel itemBeingDragged, LeapAskModel dropLocationItem, InsertLocationMode insertLocationMode)
        {
            int oldIndex = this.dataContext.Asks.IndexOf(itemBeingDragged);
            int newIndex = this.dataContext.Asks.IndexOf(dropLocationItem);
            newIndex = this.AdjustInsertPosition(oldIndex, newIndex, insertLocationMode);
            this.dataContext.Asks.Move(oldIndex, newIndex);
        }

        /// <summary>
        /// Converts the target's index into the final index for ObservableCollection.Move. When the
        /// item comes from above, removing it shifts the target up by one, so the index is lowered
        /// first; after then adds one. Example: [A, B, C, D], A (0) dropped after C (2) gives
        /// 2-1+1=2, so Move(0,2) yields [B, C, A, D]; D (3) dropped before B (1) stays 1, so
        /// Move(3,1) yields [A, D, B, C].
        /// </summary>
        private int AdjustInsertPosition(int originalPosition, int insertPosition, InsertLocationMode insertLocationMode)
        {
            bool isInsertTypeAfter = insertLocationMode == InsertLocationMode.after;

            if (originalPosition < insertPosition)
            {
                insertPosition--;
            }

            if (isInsertTypeAfter)
            {
                insertPosition++;
            }

            return insertPosition;
        }

        /// <summary>
        /// Removes the first item whose Id matches from sourceList, searching depth-first through
        /// GroupedAsks of the items that come before the match.
        /// </summary>
        private void RemoveItemFromTree(ObservableCollection<LeapAskModel> sourceList, LeapAskModel itemToRemove)
        {
            ObservableCollection<LeapAskModel> itemSourceList = sourceList;
            int itemIndex = -1;

            // The loop stops at a match, so only that one item is removed from this list; the
            // removal happens after the loop so the collection is not changed while it is being
            // enumerated.
            foreach (var ask in sourceList)
            {
                if (ask.Id == itemToRemove.Id)
                {
                    itemIndex = sourceList.IndexOf(ask);
                    break;
                }

                if (ask.GroupedAsks != null)
                {
                    this.RemoveItemFromTree(ask.GroupedAsks, itemToRemove);
                }
            }

            if (itemSourceList != null && itemIndex > -1)
            {
                itemSourceList.RemoveAt(itemIndex);
            }
        }

        /// <summary>
        /// Clears any preview left behind when the button is released without a completed drop.
        /// </summary>
        private void questionsTree_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            this.ClearPreviousDropPreviewLine();
        }

        //helper method to traverse the tree
        private static T FindAncestor<T>(DependencyObject current) where T : DependencyObject
        {
            // Checks the starting element itself first, then walks up the visual tree and returns
            // the nearest element of type T, or null when the root is reached without a match.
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

        /// <summary>
        /// Ctrl-click on an item that is already selected deselects it and empties both the single
        /// and multiple selection in the view model; other clicks are left to the default handling.
        /// </summary>
        private void TreeViewItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeListViewItemV2 item = sender as TreeListViewItemV2;
            //when ctrl key is pressed and the list item already selected then unselect the item
            if (Keyboard.Modifiers == ModifierKeys.Control)
            {
                //when ctrl key is pressed and the list item is already selected then unselect the item and clear selectedask collection
                if (item.IsSelected)
                {
                    item.IsSelected = false;
                    this.dataContext.SelectedAsk = null;
                    this.dataContext.SelectedAsks.Clear();
                }
            }
        }

        /// <summary>
        /// A double-click passes the row's model to the view model's insert-as-field command.
        /// </summary>
        private void TreeViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            TreeListViewItemV2 item = sender as TreeListViewItemV2;
            var ask = item.DataContext as LeapAskModel;
            this.dataContext.InsertAsFieldCommand.Execute(ask);
        }

        /// <summary>
        /// The Delete key passes the focused row's model to the view model's delete command.
        /// </summary>
        private void TreeViewItem_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
            {
                TreeListViewItemV2 item = sender as TreeListViewItemV2;
                var ask = item.DataContext as LeapAskModel;
                this.dataContext.DeleteCommand.Execute(ask);
            }
        }

        /// <summary>
        /// The menu opens only when the right-click lands on a TextBlock in the row; for any other
        /// source the event is marked handled, which stops the menu from opening.
        /// </summary>
        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            if(e.OriginalSource.GetType() == typeof(TextBlock))
            {               
                TreeListViewItemV2 selectedItem = sender as TreeListViewItemV2;
                ContextMenu contextMenu = selectedItem.ContextMenu;
                contextMenu.VerticalOffset = 6;
                // Places the menu 6 units below the cursor, with a horizontal offset computed from
                // the cursor, the menu width and the tree width.
                contextMenu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, contextMenu.ActualWidth,
                    this.questionsTree.ActualWidth,19);
            }
            else
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Lets the view model update the paste item's visibility before the tree's context menu is
        /// shown.
        /// </summary>
        private void questionsTree_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            ((QuestionsListUserControlViewModel)DataContext).SetPasteMenuVisibility();
        }

    }
}
