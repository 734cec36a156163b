/*
 * Sorts a collection's default view by one column and marks the direction with a SortAdorner on
 * the clicked header. The first sort on a view is ascending; each later call reverses the
 * direction of the current primary sort and replaces every earlier sort description.
 */
using ElriZa.Robin.Common.GridControl;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Data;

namespace ElriZa.Robin.Extensions
{
    public static class GridViewSortingExtensions
    {
        public static void ChangeSortOrder(this System.Collections.IEnumerable collection,
                                           string columnName,
                                           GridViewColumnHeader gridViewColumn)
        {
            // Does nothing when the default view is not a CollectionView.
            if (CollectionViewSource.GetDefaultView(collection) is CollectionView dataView)
            {
                if (dataView.SortDescriptions == null || dataView.SortDescriptions?.Count == 0)
                {
                    dataView.SortDescriptions.Add(new SortDescription(columnName, ListSortDirection.Ascending));
                    ReplaceSortAdorner(gridViewColumn, new SortAdorner(gridViewColumn, ListSortDirection.Ascending));

                    return;
                }

                // The direction comes from the old primary sort whatever its column. Example: if
                // the view is sorted ascending by Name and the Date header is clicked, the view is
                // sorted descending by Date.
                var direction = dataView.SortDescriptions[0].Direction == ListSortDirection.Ascending
                    ? ListSortDirection.Descending
                    : ListSortDirection.Ascending;

                dataView.SortDescriptions.Clear();
                dataView.SortDescriptions.Add(new SortDescription(columnName, direction));

                ReplaceSortAdorner(gridViewColumn, new SortAdorner(gridViewColumn, direction));
            }
        }
        /// <summary>
        /// At most one adorner, the first, is removed from this header before the new one is added;
        /// adorners on other headers are left as they are.
        /// </summary>
        private static void ReplaceSortAdorner(GridViewColumnHeader gridViewColumnHeader, SortAdorner newSortAdorner)
        {
            var adorners = System.Windows.Documents.AdornerLayer.GetAdornerLayer(gridViewColumnHeader).GetAdorners(gridViewColumnHeader);

            if (adorners != null && adorners.Length > 0)
            {
                System.Windows.Documents.AdornerLayer.GetAdornerLayer(gridViewColumnHeader).Remove(adorners[0]);
            }

            System.Windows.Documents.AdornerLayer.GetAdornerLayer(gridViewColumnHeader).Add(newSortAdorner);
        }
    }
}
