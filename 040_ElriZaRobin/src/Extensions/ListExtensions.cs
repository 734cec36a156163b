/*
 * Flattens a tree breadth-first and lazily: it yields each item before queuing the children that
 * childFetcher returns, and treats a null child list as no children.
 */
using System.Collections.Generic;

namespace ElriZa.Robin.Extensions
{
    public static class ListExtensions
    {
        public static IEnumerable<T> Flatten<T>(this IEnumerable<T> sequence,
                                                System.Func<T, IEnumerable<T>> childFetcher)
        {
            var itemsToYield = new Queue<T>(sequence);

            while (itemsToYield.Count > 0)
            {
                var item = itemsToYield.Dequeue();

                yield return item;

                var children = childFetcher(item);
                if (children == null) continue;
                foreach (var child in children) itemsToYield.Enqueue(child);
            }
        }
    }
}
