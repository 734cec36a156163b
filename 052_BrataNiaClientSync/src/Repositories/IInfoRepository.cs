/*
 * Saves an Info record, notifying NordeDor unless notifyNordeDor is passed as false.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface IInfoRepository : IRepository
    {
        void Save(Model.Info info, bool notifyNordeDor = true);
    }
}
