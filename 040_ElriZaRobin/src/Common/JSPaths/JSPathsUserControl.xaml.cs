/*
 * Code-behind for a WPF field tree that turns tree selection, double-click and right-click into
 * the bubbling routed events SelectedFieldChange, FieldDoubleClick and FieldRightClick, which
 * hosts can subscribe to. The selection is also written into the JSPathsUserControlViewModel held
 * in DataContext, and the expand and collapse handlers call that view model's commands, so
 * DataContext must be that view model. Double-click and right-click only count when the click
 * lands inside a TreeViewItem, found by walking up the visual tree. Further dependency properties
 * let the host supply the item context menu, the tree margin, a border value and a label-hiding
 * flag.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using ElriZa.Robin.Utility;

namespace ElriZa.Robin.Common.JSPaths
{
    public partial class JSPathsUserControl
    {
        /// <summary>
        /// Defaults to null; the constructor replaces a null value with the cmDefault menu from the
        /// control's resources.
        /// </summary>
        public static readonly DependencyProperty TreeViewItemContextMenuProperty =
        DependencyProperty.Register("TreeViewItemContextMenu", typeof(ContextMenu), typeof(JSPathsUserControl), new PropertyMetadata(null));

        public JSPathsUserControl()
        {
            // InitializeComponent must run first, since jsPathsUCRD only exists once the XAML has
            // been loaded.
            InitializeComponent();

            if ((ContextMenu)GetValue(TreeViewItemContextMenuProperty) == null)
            {
                SetValue(TreeViewItemContextMenuProperty, jsPathsUCRD["cmDefault"]);
            }
        }

        public static readonly RoutedEvent SelectedFieldChangeEvent =
            EventManager.RegisterRoutedEvent("SelectedFieldChange", RoutingStrategy.Bubble,
                typeof(RoutedEventHandler), typeof(JSPathsUserControl));

        public static readonly RoutedEvent FieldDoubleClickEvent =
            EventManager.RegisterRoutedEvent("FieldDoubleClick", RoutingStrategy.Bubble,
                typeof(RoutedEventHandler), typeof(JSPathsUserControl));

        /// <summary>
        /// Unlike the other two events, this one uses MouseRightClickRoutedEventHandler, so
        /// handlers receive the clicked item and the click point.
        /// </summary>
        public static readonly RoutedEvent FieldRightClickEvent =
            EventManager.RegisterRoutedEvent("FieldRightClick", RoutingStrategy.Bubble,
                typeof(MouseRightClickRoutedEventHandler), typeof(JSPathsUserControl));

        public event RoutedEventHandler SelectedFieldChange
        {
            add { AddHandler(SelectedFieldChangeEvent, value); }
            remove { RemoveHandler(SelectedFieldChangeEvent, value); }
        }

        public event RoutedEventHandler FieldDoubleClick
        {
            add { AddHandler(FieldDoubleClickEvent, value); }
            remove { RemoveHandler(FieldDoubleClickEvent, value); }
        }

        public event MouseRightClickRoutedEventHandler FieldRightClick
        {
            add { AddHandler(FieldRightClickEvent, value); }
            remove { RemoveHandler(FieldRightClickEvent, value); }
        }

        public ContextMenu TreeViewItemContextMenu
        {
            get { return (ContextMenu)GetValue(TreeViewItemContextMenuProperty); }
            set { SetValue(TreeViewItemContextMenuProperty, value); }
        }

        public static readonly DependencyProperty TreeListViewMarginProperty =
            DependencyProperty.Register("TreeListViewMargin", typeof(Thickness), typeof(JSPathsUserControl));
        public Thickness TreeListViewMargin
        {
            get { return (Thickness)GetValue(TreeListViewMarginProperty); }
            set { SetValue(TreeListViewMarginProperty, value); }
        }

        public static readonly DependencyProperty TreeListViewBorderProperty =
            DependencyProperty.Register("TreeListViewBorder", typeof(int), typeof(JSPathsUserControl));
        public int TreeListViewBorder
        {
            get { return (int)GetValue(TreeListViewBorderProperty); }
            set { SetValue(TreeListViewBorderProperty, value); }
        }

        public static readonly DependencyProperty HideControlLabelsProperty =
            DependencyProperty.Register("HideControlLabels", typeof(bool), typeof(JSPathsUserControl));
        public bool HideControlLabels
        {
            get { return (bool)GetValue(HideControlLabelsProperty); }
            set { SetValue(HideControlLabelsProperty, value); }
        }

        /// <summary>
        /// NewValue is cast to FieldModel, so tree items must be FieldModel instances or null. The
        /// view model is updated before the event is raised, so SelectedFieldChange handlers
        /// already see the new SelectedField.
        /// </summary>
        private void tvFields_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            RoutedEventArgs routedEvent = new RoutedEventArgs(SelectedFieldChangeEvent);

            (base.DataContext as JSPathsUserControlViewModel).SelectedField =
                (ElriZa.Robin.Common.MatterFields.FieldModel)e.NewValue;

            base.RaiseEvent(routedEvent);
        }

        private void tvFields_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Double-clicks that find no TreeViewItem above them pass through untouched; only
            // those inside an item are marked handled and reported as FieldDoubleClick.
            if ((e.OriginalSource is DependencyObject dependencyObject) && (VisualUpwardSearch(dependencyObject) != null))
            {
                e.Handled = true;
                RoutedEventArgs routedEvent = new RoutedEventArgs(FieldDoubleClickEvent);
                base.RaiseEvent(routedEvent);
            }
        }

        /// <summary>
        /// Walks visual parents from the clicked element until it reaches a TreeViewItem. For
        /// example, a TextBlock inside an item template climbs through its panels to the item,
        /// while an element outside any item reaches the root and yields null.
        /// </summary>
        static private TreeViewItem VisualUpwardSearch(DependencyObject source)
        {
            while (source != null && !(source is TreeViewItem))
                source = VisualTreeHelper.GetParent(source);

            return source as TreeViewItem;
        }

        private void tvFields_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Focus moves to the clicked item before FieldRightClick is raised, and the click
            // point is measured relative to the tree view that sent the event.
            if ((e.OriginalSource is DependencyObject dependencyObject) && (VisualUpwardSearch(dependencyObject) is TreeViewItem item))
            {
                e.Handled = true;
                item.Focus();
                TreeView treeView = sender as TreeView;
                Point mouseClickPoint = e.GetPosition(treeView);
                MouseRightClickRoutedEventArgs routedEvent =
                    new MouseRightClickRoutedEventArgs(FieldRightClickEvent, item, mouseClickPoint);
                base.RaiseEvent(routedEvent);
            }
        }

        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            ContextMenu menu = ((sender as TreeViewItem).ContextMenu);

            if (menu != null)
            {
                // The menu sits 6 units below the cursor. The horizontal offset comes from
                // ContextMenuHelper, given the cursor's x, the menu's and tree's actual widths,
                // and 19.
                menu.VerticalOffset = 6;
                menu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, menu.ActualWidth, tvFields.ActualWidth, 19);
            }
        }

        /// <summary>
        /// Requires DataContext to be a JSPathsUserControlViewModel, since the as cast yields null
        /// for any other type before ExpandAllCommand is reached.
        /// </summary>
        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            (base.DataContext as JSPathsUserControlViewModel).ExpandAllCommand.Execute();
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            (base.DataContext as JSPathsUserControlViewModel).CollapseAllCommand.Execute();
        }
    }

    /// <summary>
    /// Arguments for FieldRightClick: the TreeViewItem under the cursor and the click point in the
    /// tree view's coordinates.
    /// </summary>
    public class MouseRightClickRoutedEventArgs : RoutedEventArgs
    {
        public TreeViewItem TreeViewItem { get; private set; }
        public Point MouseClickPoint { get; set; }

        public MouseRightClickRoutedEventArgs(RoutedEvent routedEvent, TreeViewItem treeViewItem, Point mouseClickPoint)
            : base(routedEvent)
        {
            TreeViewItem = treeViewItem;
            MouseClickPoint = mouseClickPoint;
        }
    }
}
