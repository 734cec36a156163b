/*
 * Code-behind for the folder tree dialog. It listens for SelectedItem changes on the view model
 * and moves keyboard focus to the matching tree node, and it expands any node the user selects.
 * Finding a node's container needs a search through nested generators, because each TreeViewItem
 * owns the generator for its own children.
 */
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.AssignToMatter.FolderSelection
{
    /// <summary>
    /// Interaction logic for FolderSelectionDialog.xaml
    /// </summary>
    public partial class FolderSelectionDialog : UserControl
    {
        private FolderSelectionDialogViewModel _dataContext;
        public FolderSelectionDialog()
        {
            InitializeComponent();
            // The view model is read from DataContext right after InitializeComponent, so
            // DataContext must already be set by the time that call returns.
            _dataContext = DataContext as FolderSelectionDialogViewModel;
            _dataContext.PropertyChanged += viewModelPropChanged;
            Focus();
        }

        private void viewModelPropChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "SelectedItem")
            {
                var item = ContainerFromItem(folderTree.ItemContainerGenerator, _dataContext.SelectedItem);

                if (item != null)
                {
                    item.Focus();
                }
            }
        }

        private static TreeViewItem ContainerFromItem(ItemContainerGenerator containerGenerator, object item)
        {
            // This call finds only items at this generator's own level. Deeper items are found by
            // walking each branch that has a container, depth first. Items whose containers have
            // not been generated yet are not found, and null is returned.
            var container = (TreeViewItem)containerGenerator.ContainerFromItem(item);
            if (container != null)
                return container;

            foreach (var childItem in containerGenerator.Items)
            {
                var branch = containerGenerator.ContainerFromItem(childItem) as TreeViewItem;
                if (branch != null)
                {
                    // Checks the branch's direct children first. The recursive call below then
                    // repeats the search one level further down.
                    container = branch.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
                    if (container != null)
                        return container;
                    container = ContainerFromItem(branch.ItemContainerGenerator, item);
                    if (container != null)
                        return container;
                }
            }
            return null;
        }

        private void TreeView_Selected(object sender, RoutedEventArgs e)
        {
            var treeViewItem = e.OriginalSource as TreeViewItem;
            if (treeViewItem == null
                || e.Handled)
            {
                return;
            }
            // Marking the routed event handled makes later calls return at the check above, so
            // only the node that raised it is expanded.
            treeViewItem.IsExpanded = true;

            e.Handled = true;
        }
    }
}
