/*
 * Finds how deep a TreeViewItem is nested by walking up the visual tree to the nearest
 * TreeViewItem above it and recursing until none is left.
 */
using System.Windows.Controls;
using System.Windows.Media;

namespace ElriZa.Robin.Extensions
{
    internal static class TreeViewItemExtensions
    {
        public static int GetDepth(this TreeViewItem item)
        {
            TreeViewItem parent;
            while ((parent = GetParent(item)) != null)
            {
                return GetDepth(parent) + 1;
            }
            return 0;
        }

        /// <summary>
        /// Stops at the first TreeViewItem or TreeView above item. Reaching the TreeView yields
        /// null, so a top-level item has depth 0, and a null item also yields null.
        /// </summary>
        private static TreeViewItem GetParent(TreeViewItem item)
        {
            var parent = item != null ? VisualTreeHelper.GetParent(item) : null;
            while (parent != null && !(parent is TreeViewItem || parent is TreeView))
            {
                parent = VisualTreeHelper.GetParent(parent);
            }

            return parent as TreeViewItem;
        }
    }
}
