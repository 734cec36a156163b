/*
 * Processes its data and reports the name of the table it works on; it does not extend
 * IRepository.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface ISQLiteRepository
    {
        void Process();
        string GetTableName();
    }
}
