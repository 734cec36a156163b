/*
 * Exposes one argument-free read of the current SyncState.
 */
using log4net;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;
using RenteFen.Client.IPC.Client;
using RenteFen.Client.IPC.Events;

namespace BrataNia.Client.Sync.State
{
    public interface ISyncStateManager
    {
        SyncState GetCurrentState();
    }
}
