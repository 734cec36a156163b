/*
 * Internal store for recurring matters: saves with an optional NordeDor notification, then runs a
 * change queue whose items are removed or poisoned by object.
 */
namespace BrataNia.Client.Sync.Repositories
{
    interface IRecurringMatterRepository : IRepository
    {
        void Save(Model.RecurringMatter recurringMatter, bool notifyNordeDor = true);
        Model.RecurringMatter GetFromChangeQueue();
        void RemoveFromChangeQueue(Model.RecurringMatter recurringMatter);
        void MoveToPoisonQueue(Model.RecurringMatter recurringMatter);
    }
}
