using System.Windows;
using System.Windows.Media;

namespace ElriZa.Robin.Utility
{

    /// <summary>
    /// Miscellaneous helper functions for the FrameworkElement:Window hierarchy
    /// </summary>
    public static class AncestorUtils
    {
        /// <summary>
        /// Returns the ancestor of the specified type.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="current"></param>
        /// <returns></returns>
        public static T FindAncestor<T>(DependencyObject current)
          where T : DependencyObject
        {
            // Tests current itself first, so a T is returned as is. Null input throws inside
            // GetParent. The walk ends with null at the visual root.
            do
            {
                if (current is T t)
                {
                    return t;
                }
                current = VisualTreeHelper.GetParent(current);
            }
            while (current != null);
            return null;
        }
    }
}
