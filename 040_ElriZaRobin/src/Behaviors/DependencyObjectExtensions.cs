/*
 * Lazily walks a visual tree depth-first, yielding each child before its own descendants, and
 * finds the first descendant of a given type.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ElriZa.Robin.Behaviors
{
    public static class DependencyObjectExtensions
    {
        public static T GetVisualDescendant<T>(this DependencyObject visual)
            where T : DependencyObject =>
            visual.GetVisualDescendants().FirstOrDefault(d => d is T) as T;

        /// <summary>
        /// For a root with children A (holding A1) and B, this yields A, A1, B; a null root yields
        /// nothing.
        /// </summary>
        public static IEnumerable<DependencyObject> GetVisualDescendants(this DependencyObject visual)
        {
            if (visual == null) yield break;

            for (var i = 0; i < VisualTreeHelper.GetChildrenCount(visual); i++)
            {
                var child = VisualTreeHelper.GetChild(visual, i);
                yield return child;
                foreach (var descendent in GetVisualDescendants(child))
                    yield return descendent;
            }
        }
    }
}
