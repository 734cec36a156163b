/*
 * Code-behind for the enotes tree: passes tree selection, double-clicks and context-menu opening
 * to the view model held in DataContext, and exposes Reload and HasLoaded to outside callers.
 * Every handler casts DataContext to EnotesUserControlViewModel, so that view model must be set
 * before these events fire.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ElriZa.Robin.Utility;

namespace ElriZa.Robin.Enotes
{
    using System.Windows.Input;
    using global::Prism.Events;
    using ElriZa.Robin.TemplateData;
    using ElriZa.Robin.TemplateData.Models;
    using ElriZa.Services;

    /// <summary>
    /// Interaction logic for EnotesUserControl.xaml
    /// </summary>
    public partial class EnotesUserControl : UserControl
    {
        /// <summary>
        /// True once the view model holds at least one top-level item, so a template with no items
        /// reads as not loaded.
        /// </summary>
        public bool HasLoaded => ((DataContext as EnotesUserControlViewModel)!).Items.Count > 0;

        public void Reload()
        {
            ((DataContext as EnotesUserControlViewModel)!).RefreshEnotesCommand.Execute();
        }

        public EnotesUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Walks up the visual tree from the clicked element to the nearest TreeViewItem and
        /// returns null if there is none.
        /// </summary>
        private static TreeViewItem? VisualUpwardSearch(DependencyObject source)
        {
            while (source != null && !(source is TreeViewItem))
                source = VisualTreeHelper.GetParent(source);

            return source as TreeViewItem;
        }

        private void tvFields_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            (DataContext as EnotesUserControlViewModel).SelectedTemplateItem = (TemplateItem)e.NewValue;
        }

        private void TreeViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Only the selected item runs the insert, so parent items that also get the
            // double-click do nothing.
            if (((TreeViewItem)sender).IsSelected)
            {
                (DataContext as EnotesUserControlViewModel).DefaultInsertCommand.Execute();
            }
        }
        
        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            var myTreeViewItem = VisualUpwardSearch(e.OriginalSource as DependencyObject);
            // The event also reaches ancestor items; comparing with sender handles it only on the
            // item under the cursor.
            if (myTreeViewItem == sender)
            {
                myTreeViewItem.Focus();

                EnotesUserControlViewModel viewModel = ((DataContext as EnotesUserControlViewModel));
                // Updates the visibility flags for the current selection before
                // ShowInsertFieldContextMenu is read below.
                viewModel.SetContextMenuVisibilityCommand.Execute();

                if (viewModel.ShowInsertFieldContextMenu)
                {
                    if (myTreeViewItem.IsSelected)
                    {
                        ContextMenu? curContextMenu = myTreeViewItem.ContextMenu;
                        double verticalOffset = 6;
                        curContextMenu.VerticalOffset = verticalOffset;
                        // The helper uses the cursor position, the menu's width, the tree's width
                        // and an indent of 19 to place the menu.
                        double horizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, curContextMenu.ActualWidth, tvFields.ActualWidth, indent: 19);
                        curContextMenu.HorizontalOffset = horizontalOffset;
                    }
                }
                else
                {
                    // Marking the event handled stops the menu from opening for item types that
                    // have no insert options.
                    e.Handled = true;
                }    
            }            
        }
    }
}
