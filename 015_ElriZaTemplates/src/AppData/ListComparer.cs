/*
 * Set-style comparisons between an old and a new list, using T's default equality. For types
 * implementing IEquatable<T> that means their own Equals. Except and Intersect also collapse
 * duplicates.
 */
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Templates.AppData
{
    public class ListComparer<T>
    {
        public List<T> GetDeleted(List<T> oldList, List<T> newList)
        {
            return oldList.Except(newList).ToList();
        }

        public List<T> GetAdded(List<T> oldList, List<T> newList)
        {
            return newList.Except(oldList).ToList();
        }

        public List<T> GetRetained(List<T> oldList, List<T> newList)
        {
            return oldList.Intersect(newList).ToList();
        }

        /// <summary>
        /// The result is the retained items in old-list order, taken from the old list so their
        /// existing values stay, followed by the new-only items.
        /// </summary>
        public List<T> MergeList(List<T> oldList,  List<T> newList)
        {
            var added = this.GetAdded(oldList, newList);
            return this.GetRetained(oldList, newList).Concat(added).ToList();
        }
    }
}
