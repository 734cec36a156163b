/*
 * Declares a small holder for sort settings and a TreeView behavior that mirrors the tree's
 * selected item into a bindable SelectedItem dependency property. The behavior subscribes to
 * SelectedItemChanged when attached and unsubscribes when detaching, and each selection change in
 * the tree writes the new item into SelectedItem. When SelectedItem is set to a TreeViewItem, the
 * change callback marks that item selected; other values, such as data items, only update the
 * property.
 */
using Microsoft.Xaml.Behaviors;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.AssignToMatter.Behaviors
{
    //**************************************************************************
    // Class SortParams
    // This is a simple container class for the sort column and the sort
    // direction
    //
    //**************************************************************************
    public class SortParams
    {
        public ListSortDirection SortDirection { get; set; }

        public string SortMemberPath { get; set; }
    }

    //**************************************************************************
    // Class BindableSelectedItemBehavior
    // This class defines an behaviour which exposes a read/write dependency 
    // property SelectedItem
    // The property is updated when the SelectedItem property of the TreeView
    // changes.
    //
    //**************************************************************************
    public class BindableSelectedItemBehavior : Behavior<TreeView>
    {
        #region Dependency property
        public object SelectedItem
        {
            get { return this.GetValue(SelectedItemProperty); }
            set { this.SetValue(SelectedItemProperty, value); }
        }
        /// <summary>
        /// Defaults to null. The callback runs only when the value actually changes, so setting the
        /// same item again does nothing.
        /// </summary>
        public static readonly DependencyProperty SelectedItemProperty =
        DependencyProperty.Register("SelectedItem", typeof(object), typeof(BindableSelectedItemBehavior),
        new UIPropertyMetadata(null, new PropertyChangedCallback(OnSelectedItemChanged)));

        private static void OnSelectedItemChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            // Only TreeViewItem containers can be selected this way. A data object bound from a
            // view model makes the cast null, and the tree selection is left unchanged.
            var newValue = e.NewValue as TreeViewItem;
            if (newValue != null)
            {
                newValue.SetValue(TreeViewItem.IsSelectedProperty, true);
            }
        }
        #endregion Dependency property

        protected override void OnAttached()
        {
            base.OnAttached();
            this.AssociatedObject.SelectedItemChanged += OnTreeViewSelectedItemChanged;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            if (this.AssociatedObject != null)
            {
                // Guarded so that detaching with no tree attached does nothing beyond the base
                // call.
                this.AssociatedObject.SelectedItemChanged -= OnTreeViewSelectedItemChanged;
            }
        }

        private void OnTreeViewSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Writing the property also raises the change callback, which for a TreeViewItem sets
            // IsSelected to true, the value it already has here.
            this.SelectedItem = e.NewValue;
        }
    }
}
