using System;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    /// The SQLite store holds the staff list only; staff records and their change queue are kept by
    /// FileStaffRepository.
    /// </summary>
    public partial class SQLiteStaffRepository
    {
        public void Save(Staff staff, bool notifyNordeDor = true)
        {
            throw new NotSupportedException();
        }

        public Staff GetFromChangeQueue()
        {
            throw new NotSupportedException();
        }

        public void RemoveFromChangeQueue(Guid staffId)
        {
            throw new NotSupportedException();
        }

        public void MoveToPoisonQueue(Guid staffId)
        {
            throw new NotSupportedException();
        }
    }
}
