using log4net;
using BrataNia.Common;
using BrataNia.Common.Client.Backup;
using BrataNia.Common.Manager;
using BrataNia.Contracts.DataContracts;
using BrataNia.SuperDiary.Resymer;
using BrataNia.SuperDiary.SyncUpdater;
using BrataNia.SuperDiary.Util;
using RenteFen.Client.IPC.Client;
using RenteFen.Client.IPC.Events;

namespace BrataNia.Client.Sync.State
{
    /// <summary>
    /// Exposes the current sync state to callers.
    /// </summary>
    public interface ISyncStateManager
    {
        SyncState GetCurrentState();
    }
}
