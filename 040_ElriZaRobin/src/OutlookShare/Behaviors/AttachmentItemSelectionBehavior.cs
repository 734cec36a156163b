/*
 * Attached behavior that lets a click on a tree item toggle it. Setting the flag to true on a
 * TreeViewItem subscribes a mouse-up handler, and setting it to false removes it. The handler
 * flips the item's expansion, marks the event handled, and flips the bound DocumentNodeModel's
 * selection unless that node is a folder.
 */
using ElriZa.Robin.Model;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.OutlookShare.Behaviors
{
    public class AttachmentItemSelectionBehavior
    {
        public static DependencyProperty AttachmentItemSelectProperty = DependencyProperty.RegisterAttached(
            "AttachmentItemSelect", typeof(bool),
            typeof(AttachmentItemSelectionBehavior), new UIPropertyMetadata(AttachmentItemSelectChanged));

        public static void SetAttachmentItemSelect(DependencyObject target, bool value)
        {
            target.SetValue(AttachmentItemSelectProperty, value);
        }

        public static object GetAttachmentItemSelect(DependencyObject target)
        {
            return target.GetValue(AttachmentItemSelectProperty);
        }

        private static void AttachmentItemSelectChanged(DependencyObject target, DependencyPropertyChangedEventArgs e)
        {
            if (target is TreeViewItem selectableItem)
            {
                // Values that are not booleans leave the subscription unchanged.
                if (!(e.NewValue is bool)) return;
                if ((bool)e.NewValue)
                    selectableItem.MouseLeftButtonUp += OnMouseLeftButtonUp;
                else
                    selectableItem.MouseLeftButtonUp -= OnMouseLeftButtonUp;
            }
        }

        private static void OnMouseLeftButtonUp(object sender, RoutedEventArgs e)
        {
            if (!(sender is TreeViewItem item) || e.Handled)
                return;

            item.IsExpanded = !item.IsExpanded;
            // Marking the event handled stops ancestor TreeViewItems from toggling as the same
            // event bubbles up to them, because the guard above skips events that are already
            // handled.
            e.Handled = true;

            var viewModel = item.DataContext as DocumentNodeModel;
            if(!viewModel.IsFolder)
            viewModel.IsNodeSelected = !viewModel.IsNodeSelected;
        }

    }
}
