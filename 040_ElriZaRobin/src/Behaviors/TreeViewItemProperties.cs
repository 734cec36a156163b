/*
 * Attached property that lets a tree item run a supplied action to load its children lazily when
 * it is expanded. Setting the action hooks the item's Expanded event. On expansion the action
 * receives the item's DataContext, but only while the item's sole child is a "loading..."
 * placeholder, so children already loaded are not fetched again.
 */
using System;
using System.Windows;
using ElriZa.Robin.CustomTreeListView;

namespace ElriZa.Robin.Behaviors
{
    public static class TreeViewItemProperties
    {
        public static readonly DependencyProperty OnExpandedActionProperty =
            DependencyProperty.RegisterAttached(
                "OnExpandedAction",
                typeof(Action<object>),
                typeof(TreeViewItemProperties),
                new PropertyMetadata(OnOnExpandedActionChanged));

        public static void SetOnExpandedAction(DependencyObject o, Action<object> value)
        {
            o.SetValue(OnExpandedActionProperty, value);
        }

        public static Action<object> GetOnExpandedAction(DependencyObject o)
        {
            return (Action<object>)o.GetValue(OnExpandedActionProperty);
        }

        private static void OnOnExpandedActionChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            var item = dependencyObject as TreeListViewItemV2;

            // Subscribes only on a null-to-value change and unsubscribes only on a value-to-null
            // change. Swapping one action for another therefore keeps a single handler, which
            // reads the current action at event time.
            if (e.OldValue == null && e.NewValue != null)
            {
                item.Expanded += TreeViewItemOnExpanded;
            }
            else if (e.OldValue != null && e.NewValue == null)
            {
                item.Expanded -= TreeViewItemOnExpanded;
            }
        }

        private static void TreeViewItemOnExpanded(object sender, RoutedEventArgs routed)
        {
            var item = sender as TreeListViewItemV2;
            var onExpandedAction = GetOnExpandedAction(item);

            //Only load children if the item has a single placeholder child node
            if (onExpandedAction != null && item.Items.Count == 1 && IsDummyChildItem(item))
            {
                var parentTreeViewItemViewModel = (item).DataContext;
                onExpandedAction.Invoke(parentTreeViewItemViewModel);
            }
        }

        /// <summary>
        /// A placeholder is recognised by a Name of "loading..." on either of the two node model
        /// types; any other item counts as real data.
        /// </summary>
        private static bool IsDummyChildItem(TreeListViewItemV2 treeViewItem) =>
             (treeViewItem.Items[0] is Common.MatterFields.FieldModel model) ? model.Name == "loading..." :
             (treeViewItem.Items[0] is Common.FieldInfoList.FieldPropertyTreeNode model1) ? model1.Name == "loading..." : false;
    }
}
