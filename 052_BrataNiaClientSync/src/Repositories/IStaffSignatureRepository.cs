/*
 * Extends the staff repository with an update for one staff signature and a parameterless update
 * of signatures.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IStaffSignatureRepository : IStaffRepository
    {
        void UpdateStaffSignature(StaffSignature staffEntry);
        void UpdateStaffSignatures();
    }
}
