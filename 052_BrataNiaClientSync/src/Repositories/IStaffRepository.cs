/*
 * Staff records and lists are saved with an optional NordeDor notification, and a change queue is
 * removed from and poisoned by staff Guid.
 */
using System;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IStaffRepository : IRepository
    {
        void Save(Staff staff, bool notifyNordeDor = true);

        void SaveStaffList(StaffList staffList, bool notifyNordeDor = true);
        /// <summary>
        /// Unlike Save and SaveStaffList, this entry save takes no notification flag.
        /// </summary>
        void SaveStaffListEntry(StaffListEntry staffEntry);
        Staff GetFromChangeQueue();

        void RemoveFromChangeQueue(Guid staffId);

        void MoveToPoisonQueue(Guid staffId);
    }
}
