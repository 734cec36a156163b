/*
 * Code-behind for a tree of template fields that passes user actions to a
 * TemplateDataUserControlViewModel taken from DataContext. Selecting a node updates the view
 * model's SelectedTemplateItem, which the double-click, context-menu and find handlers then rely
 * on. A right-click first focuses the node, so it becomes selected before its context menu opens.
 * When a find in the document returns several matches, the control raises a bubbling
 * MoreSearchResult event for an ancestor to handle.
 */
using ElriZa.Robin.ContentControlSearch;
using ElriZa.Robin.TemplateData.Models;
using ElriZa.Robin.Utility;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace ElriZa.Robin.TemplateData
{
    public partial class TemplateDataUserControl : UserControl
    {
        public TemplateDataUserControl()
        {
            InitializeComponent();
        }

        public event MoreSearchResultEventHandler MoreSearchResult
        {
            add => AddHandler(MoreSearchResultEvent, value);
            remove => RemoveHandler(MoreSearchResultEvent, value);
        }

        /// <summary>
        /// Bubble routing lets any ancestor element subscribe to this event, not just code holding
        /// a reference to this control.
        /// </summary>
        public static readonly RoutedEvent MoreSearchResultEvent =
            EventManager.RegisterRoutedEvent(
                "MoreSearchResult",
                RoutingStrategy.Bubble,
                typeof(MoreSearchResultEventHandler),
                typeof(TemplateDataUserControl));

        private void FindInDocumentMenuItem_Click(object sender, RoutedEventArgs e)
        {
            TemplateDataUserControlViewModel sourceUserControlViewModel = DataContext as TemplateDataUserControlViewModel;
            ElriZa.Services.ContentControls.FindInDocumentResult findInDocumentResult = sourceUserControlViewModel.FindInDocument();
            // The event is raised only for two or more matches; with zero or one match this
            // handler does nothing more.
            if (findInDocumentResult.SearchResults.Count > 1)
            {
                TemplateItem sourceTemplate = sourceUserControlViewModel.SelectedTemplateItem;
                MoreSearchResultEventArgs routedEvent = new MoreSearchResultEventArgs(MoreSearchResultEvent, findInDocumentResult, sourceTemplate.Name, ElriZa.Content.Contracts.Models.MappingType.Field);
                RaiseEvent(routedEvent);
            }
        }

        private void tvFields_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            var templateDataUserControlViewModel = DataContext as TemplateDataUserControlViewModel;
            // NewValue is cast directly, so the tree's items are expected to be TemplateItem
            // instances.
            templateDataUserControlViewModel.SelectedTemplateItem = (TemplateItem)e.NewValue;
        }

        private void TreeViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            TreeViewItem node = sender as TreeViewItem;
            // Enclosing tree items also receive the double-click; only the selected node runs the
            // command, so it runs once.
            if (node.IsSelected)
            {
                TemplateDataUserControlViewModel templateDataUserControlViewModel = DataContext as TemplateDataUserControlViewModel;
                templateDataUserControlViewModel.DefaultInsertFieldCommand.Execute();
            }
        }

        private static TreeViewItem VisualUpwardSearch(DependencyObject source)
        {
            // Climbs visual parents until a TreeViewItem is found, or returns null at the root.
            while (source != null && !(source is TreeViewItem))
                source = VisualTreeHelper.GetParent(source);

            return source as TreeViewItem;
        }

        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            TreeViewItem item = VisualUpwardSearch(e.OriginalSource as DependencyObject);
            // The event bubbles through nested items; this check lets only the item under the
            // cursor configure the menu.
            if (item == sender)
            {
                TemplateDataUserControlViewModel templateDataUserControlViewModel = DataContext as TemplateDataUserControlViewModel;
                // This command sets ShowInsertFieldContextMenu, which the next line reads, so it
                // must run first.
                templateDataUserControlViewModel.SetContextMenuVisibilityCommand.Execute();
                if (templateDataUserControlViewModel.ShowInsertFieldContextMenu)
                {
                    ContextMenu insertFieldContextMenu = item.ContextMenu;
                    insertFieldContextMenu.DataContext = templateDataUserControlViewModel;

                    insertFieldContextMenu.VerticalOffset = 6.0;
                    insertFieldContextMenu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, insertFieldContextMenu.ActualWidth, tvFields.ActualWidth, 19);
                }
                else
                {
                    // Marking the event handled stops this item's context menu from opening.
                    e.Handled = true;
                }
            }
        }

        private void TreeViewItem_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeViewItem node = sender as TreeViewItem;
            // Focusing a TreeViewItem selects it, so SelectedTemplateItem points at the
            // right-clicked node before the menu opens.
            node.Focus();
        }
    }
}
