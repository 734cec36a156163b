/*
 * Internal mailing store: saves with an optional NordeDor notification and has a change queue that
 * ends in removal or poisoning.
 */
namespace BrataNia.Client.Sync.Repositories
{
    interface IMailingRepository : IRepository
    {
        void Save(Model.Mailing mailing, bool notifyNordeDor = true);
        Model.Mailing GetFromChangeQueue();
        void RemoveFromChangeQueue(Model.Mailing mailing);
        void MoveToPoisonQueue(Model.Mailing mailing);
    }
}
