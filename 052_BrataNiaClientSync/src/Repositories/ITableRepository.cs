/*
 * Saves single tables, and saves table lists with an optional NordeDor notification.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface ITableRepository : IRepository
    {
        void Save(Model.Table table);
        void SaveTableList(Model.TableList tableList, bool notifyNordeDor = true);
    }
}
