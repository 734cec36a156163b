/*
 * Internal contract, since no access modifier is given, that saves billing descriptions passed as
 * one string.
 */
namespace BrataNia.Client.Sync.Repositories
{
    interface IAccountingDataRepository
    {
        void SaveBillingDescription(string billingDescriptions);
    }
}
