/*
 * Keeps a TreeListViewV2's selection and a bindable SelectedItem property in step in both
 * directions. Setting the property walks the generated item containers recursively, then selects
 * and scrolls to the one whose DataContext matches. The view's own selection change writes back to
 * the property, and the shared _modelHandled flag keeps each direction from echoing into the
 * other. Containers that appear later are caught by a Loaded event setter added to the item
 * container style and by collection-change notifications. A right-click focuses the item under the
 * mouse.
 */
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using ElriZa.Robin.CustomTreeListView;
using Microsoft.Xaml.Behaviors;

namespace ElriZa.Robin.Behaviors
{
    // A behavior that keeps the selected item of a tree list view in sync with a bindable property
    public class TreeListViewSelectedItemBehavior : Behavior<TreeListViewV2>
    {
        public delegate bool IsChildOfPredicate(object nodeA, object nodeB);

        /// <summary>
        /// Defaults to null and binds two-way, so selection made in the view reaches the bound
        /// source without setting Mode.
        /// </summary>
        public static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register(nameof(SelectedItem),
                typeof(object),
                typeof(TreeListViewSelectedItemBehavior),
                new FrameworkPropertyMetadata(
                    null,
                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                    OnSelectedItemChanged));

        //----------------------------------------------------------------------------------------------------

        private readonly EventSetter _treeViewItemEventSetter;
        /// <summary>
        /// True while the property is being pushed into the view, so the view's selection handler
        /// returns instead of writing back.
        /// </summary>
        private bool _modelHandled = false;

        //----------------------------------------------------------------------------------------------------

        public object SelectedItem
        {
            get => GetValue(SelectedItemProperty);
            set => SetValue(SelectedItemProperty, value);
        }

        //----------------------------------------------------------------------------------------------------

        public TreeListViewSelectedItemBehavior()
        {
            // One setter instance is kept so it can be checked for, added to and later removed
            // from the container style.
            _treeViewItemEventSetter = new EventSetter(FrameworkElement.LoadedEvent,
                new RoutedEventHandler(OnTreeViewItemLoaded));
        }

        //----------------------------------------------------------------------------------------------------

        private static void OnSelectedItemChanged(DependencyObject sender, DependencyPropertyChangedEventArgs args)
        {
            var actor = (TreeListViewSelectedItemBehavior) sender;
            // Skips the change when it is already being applied, and skips it before attachment
            // when there is no view to update.
            if (actor._modelHandled)
            {
                return;
            }

            if (actor.AssociatedObject is null)
            {
                return;
            }

            // Selecting an item raises the view's SelectedItemChanged, and the flag stops that
            // event from writing back into SelectedItem in the middle of the walk.
            actor._modelHandled = true;
            actor.UpdateAllTreeViewItems();
            actor._modelHandled = false;
        }

        //----------------------------------------------------------------------------------------------------

        private void UpdateTreeViewItem(TreeListViewItemV2 item, bool recurse)
        {
            // A null SelectedItem leaves the current selection as it is, so nothing is deselected.
            if (SelectedItem is null)
            {
                return;
            }
            
            var element = item.DataContext;

            // Both sides are typed object, so this is a reference comparison.
            if (SelectedItem == element)
            {
                if (!item.IsSelected)
                {
                    item.IsSelected = true;
                    item.BringIntoView();
                }
            }
            else
            {
                // Only generated containers are visited; children with no container are skipped
                // here and are checked by OnTreeViewItemLoaded when they load.
                if (recurse)
                {
                    foreach (var child in item.Items)
                    {
                        if (item.ItemContainerGenerator.ContainerFromItem(child) is TreeListViewItemV2 childContainer)
                        {
                            UpdateTreeViewItem(childContainer, true); 
                        }
                    }
                }
            }
        }

        //----------------------------------------------------------------------------------------------------

        private void UpdateAllTreeViewItems()
        {
            var treeView = AssociatedObject;
            foreach (var item in treeView.Items)
            {
                if (treeView.ItemContainerGenerator.ContainerFromItem(item) is TreeListViewItemV2 container)
                {
                    UpdateTreeViewItem(container, true);
                }
            }
        }

        //----------------------------------------------------------------------------------------------------

        private void UpdateTreeViewItemStyle()
        {
            // With no container style set, a new style based on the one found for
            // TreeListViewItemV2 is created, so adding the setter keeps the existing look.
            if (AssociatedObject.ItemContainerStyle is null)
            {
                var style = new Style(typeof(TreeListViewItemV2),
                    AssociatedObject.TryFindResource(typeof(TreeListViewItemV2)) as Style);
                AssociatedObject.ItemContainerStyle = style;
            }

            // The Contains check stops the same setter from being added twice to a style that
            // already has it.
            if (!AssociatedObject.ItemContainerStyle.Setters.Contains(_treeViewItemEventSetter))
            {
                AssociatedObject.ItemContainerStyle.Setters.Add(_treeViewItemEventSetter);
            }
        }

        //----------------------------------------------------------------------------------------------------

        private void OnTreeViewItemsChanged(object sender, NotifyCollectionChangedEventArgs args) 
        {
            // Re-applies the selection when items change, since newly created containers may hold
            // the selected item.
            UpdateAllTreeViewItems();
        }

        //----------------------------------------------------------------------------------------------------

        private void OnTreeViewSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> args)
        {
            if (_modelHandled)
            {
                return;
            }

            // Selection changes are ignored while the item collection reports no source
            // collection.
            if (AssociatedObject.Items.SourceCollection is null)
            {
                return;
            }

            SelectedItem = args.NewValue;
        }

        //----------------------------------------------------------------------------------------------------

        private void OnTreeViewItemLoaded(object sender, RoutedEventArgs args)
        {
            // The check is not recursive, because each child container raises its own Loaded
            // event.
            UpdateTreeViewItem((TreeListViewItemV2) sender, false);
        }

        //----------------------------------------------------------------------------------------------------

        // Select the tree view item upon right-clicking on it
        // So that we can perform actions upon it, e.g. using its context menu.
        private void OnPreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The source object could be a control in a tree item data template,
            // e.g. an editable text block.
            var source = e.OriginalSource as DependencyObject;

            // The clicked element may sit inside the item's template, so the search climbs to the
            // owning item.
            var treeViewItem = VisualUpwardSearch(source);

            if (treeViewItem != null)
            {
                treeViewItem.Focus();
                // Marking the press handled stops further processing of this right-button press
                // after the item is focused.
                e.Handled = true;
            }
        }

        //----------------------------------------------------------------------------------------------------

        // Search up the VisualTree until we reach a TreeListViewItem
        private static TreeListViewItemV2 VisualUpwardSearch(DependencyObject source)
        {
            // Returns null when the click is outside any item, because the walk then climbs past
            // the root.
            while (source is not null and not TreeListViewItemV2)
            {
                source = VisualTreeHelper.GetParent(source);
            }

            return source as TreeListViewItemV2;
        }

        //----------------------------------------------------------------------------------------------------

        protected override void OnAttached()
        {
            base.OnAttached();

            AssociatedObject.SelectedItemChanged += OnTreeViewSelectedItemChanged;
            ((INotifyCollectionChanged) AssociatedObject.Items).CollectionChanged += OnTreeViewItemsChanged;
            AssociatedObject.PreviewMouseRightButtonDown += OnPreviewMouseRightButtonDown;
            // The style and setter go in before the first sync, so containers that load later are
            // checked as well.
            UpdateTreeViewItemStyle();

            // Set so that selecting the item for the initial property value does not write back
            // into SelectedItem.
            _modelHandled = true;
            UpdateAllTreeViewItems();
            _modelHandled = false;
        }

        //----------------------------------------------------------------------------------------------------

        protected override void OnDetaching()
        {
            base.OnDetaching();

            if (AssociatedObject is not null)
            {
                // Removes the setter so containers that load later no longer call into the
                // detached behavior.
                AssociatedObject.ItemContainerStyle?.Setters?.Remove(_treeViewItemEventSetter);
                AssociatedObject.SelectedItemChanged -= OnTreeViewSelectedItemChanged;
                ((INotifyCollectionChanged) AssociatedObject.Items).CollectionChanged -= OnTreeViewItemsChanged;
                AssociatedObject.PreviewMouseRightButtonDown -= OnPreviewMouseRightButtonDown;               
            }
        }
    }
}
