/*
 * Stores search menus and search orders, and finds a search order by its integer id;
 * SaveSearchMenu has the same signature on ICommonLeapDataRepository.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ISearchRepository : IRepository
    {
        void SaveSearchMenu(SearchMenu searchMenu);
        void SaveSearchOrder(Model.SearchOrder searchOrder);
        SearchOrder Find(int searchOrderId);
    }
}
