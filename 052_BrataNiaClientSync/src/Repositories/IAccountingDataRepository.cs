/*
 * Contract for storing billing description text passed as one string.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IAccountingDataRepository
    {
        void SaveBillingDescription(string billingDescriptions);
    }
}
