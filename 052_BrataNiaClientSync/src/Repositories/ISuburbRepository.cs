/*
 * Saves a suburb list, notifying NordeDor unless notifyNordeDor is false.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ISuburbRepository : IRepository
    {
        void SaveSuburbList(SuburbList suburbs, bool notifyNordeDor = true);
    }
}
