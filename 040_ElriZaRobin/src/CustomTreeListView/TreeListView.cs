using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.CustomTreeListView
{
    /// <summary>
    /// A tree whose rows are laid out in the columns of a GridView (View), like a ListView; each
    /// row is a TreeListViewItem.
    /// </summary>
    public class TreeListView : TreeView
    {
        public static readonly DependencyProperty ViewProperty =
            DependencyProperty.Register(nameof(View), typeof(ViewBase), typeof(TreeListView));

        static TreeListView()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TreeListView), new FrameworkPropertyMetadata(typeof(TreeListView)));
        }

        public ViewBase View
        {
            get { return (ViewBase)GetValue(ViewProperty); }
            set { SetValue(ViewProperty, value); }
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
