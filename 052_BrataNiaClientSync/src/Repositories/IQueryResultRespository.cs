/*
 * Saves one QueryResultData record.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface IQueryResultRespository : IRepository
    {
        void Save(Model.QueryResultData queryResultData);
    }
}
