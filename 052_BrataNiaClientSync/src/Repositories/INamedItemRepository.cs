/*
 * Saves a named item list, notifying NordeDor unless notifyNordeDor is false.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface INamedItemRepository : IRepository
    {
        void SaveNamedItemList(Model.NamedItemList namedItemList, bool notifyNordeDor = true);
    }
}
