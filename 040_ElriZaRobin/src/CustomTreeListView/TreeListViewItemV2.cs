/*
 * Provides a tree view and item pair whose generated containers are TreeListViewItemV2, so each
 * item can report its nesting depth.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.CustomTreeListView
{
    public class TreeListViewV2 : TreeView
    {
        protected override DependencyObject GetContainerForItemOverride()
        {
            return new TreeListViewItemV2();
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is TreeListViewItemV2;
        }
    }

    public class TreeListViewItemV2 : TreeViewItem
    {
        /// <summary>
        /// -1 marks the depth as not yet computed. It is computed on first read and then cached.
        /// </summary>
        int _level = -1;

        public int Level
        {
            get
            {
                if (_level == -1)
                {
                    // Gets the owning container. Top-level items belong to the TreeView, so the
                    // cast gives null and their level is 0, their children are 1, and so on.
                    TreeListViewItemV2 item = ItemsControl.ItemsControlFromItemContainer(this) as TreeListViewItemV2;
                    _level = item != null ? item.Level + 1 : 0;
                }
                return _level;
            }
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new TreeListViewItemV2();
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is TreeListViewItemV2;
        }
    }
}
