/*
 * Extension helpers for finding a tree item's container and for case-insensitive text matching.
 */
using System.Windows.Controls;

namespace ElriZa.Robin
{

    public static class ExtensionsMethods
    {
        /// <summary>
        /// Depth-first search that tries the direct container first and then each child's
        /// generator. Children whose containers are not generated yet come back null and are
        /// skipped.
        /// </summary>
        public static TreeViewItem ContainerFromItemRecursive(this ItemContainerGenerator root, object item)
        {
            var treeViewItem = root.ContainerFromItem(item) as TreeViewItem;
            if (treeViewItem != null)
                return treeViewItem;
            foreach (var subItem in root.Items)
            {
                treeViewItem = root.ContainerFromItem(subItem) as TreeViewItem;
                var search = treeViewItem?.ItemContainerGenerator.ContainerFromItemRecursive(item);

                if (search != null)
                    return search;
            }
            return null;
        }

        public static bool ContainsText(this string text, string searchText)
        {
            // A null text yields a null comparison, which gives false.
            return text?.IndexOf(searchText, System.StringComparison.OrdinalIgnoreCase) >= 0;
        }
        
    }
}
