using System.Windows;
using System.Windows.Media;

namespace ElriZa.Robin.Extensions
{
    internal static class WpfExtensions
    {
        /// <summary>
        /// Returns source itself when it is already a T, and null when no ancestor is one.
        /// </summary>
        internal static T VisualUpwardSearch<T>(DependencyObject source) where T : DependencyObject
        {
            var parent = source;
            while (parent != null && parent is not T)
            {
                DependencyObject tmp = null;

                // This performs better compared to LogicalTreeHelper.GetParent
                if (parent is Visual || parent is System.Windows.Media.Media3D.Visual3D)
                {
                    tmp = VisualTreeHelper.GetParent(parent);
                }

                // This supplements VisualTreeHelper.GetParent which only supports Visual types.
                // If the source is a 'Popup', 'TextBlock', 'ImageIcon', etc for instance, this is required
                if (tmp == null)
                {
                    parent = LogicalTreeHelper.GetParent(parent);
                }
                else
                {
                    parent = tmp;
                }
            }

            return parent as T;
        }

        /// <summary>
        /// Depth-first over the visual tree only, returning the first match in child order. With an
        /// empty name, the first T found wins. With a name, a T whose Name differs is skipped along
        /// with its whole subtree. A null parent gives null.
        /// </summary>
        public static T FindChild<T>(DependencyObject parent, string childName) where T : DependencyObject
        {
            // Confirm parent and childName are valid. 
            if (parent == null) return null;

            T foundChild = null;

            // Template parts that have not been applied yet are not visual children, so they
            // cannot be found.
            var numberOfChildren = VisualTreeHelper.GetChildrenCount(parent);

            for (var i = 0; i < numberOfChildren; i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);

                // If the child is not of the request child type child
                if (child is not T childType)
                {
                    // recursively drill down the tree
                    foundChild = FindChild<T>(child, childName);

                    // If the child is found, break so we do not overwrite the found child. 
                    if (foundChild != null) break;
                    continue;
                }
                else if (!string.IsNullOrEmpty(childName))
                {
                    // If the child's name is set for search
                    if (child is not FrameworkElement frameworkElement || frameworkElement.Name != childName)
                        // If the child's name is not matching, keep searching 
                        continue;
                    else
                    {
                        // found the child
                        foundChild = (T)child;
                        break;
                    }
                }
                else
                {
                    foundChild = (T)child;
                    break;
                }
            }
            return foundChild;
        }
    }
}
