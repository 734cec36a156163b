/*
 * A tree view item with its own default style whose generated child containers are further
 * TreeListViewItems, so every nested level uses that style.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.CustomTreeListView
{
    public class TreeListViewItem : TreeViewItem
    {
        static TreeListViewItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TreeListViewItem), new FrameworkPropertyMetadata(typeof(TreeListViewItem)));
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new TreeListViewItem();
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is TreeListViewItem;
        }
    }
}
