/*
 * Applies the changes described by a UserDataListVersion.
 */
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Helper
{
    public interface IMatterCardPersonListDeltaHelper
    {
        void ProcessDelta(UserDataListVersion userDataListVersion);
    }
}
