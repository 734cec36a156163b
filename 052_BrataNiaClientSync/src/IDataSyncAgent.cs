/*
 * Sync agent lifecycle: set the current SyncState, then start and stop the agent.
 */
using BrataNia.Client.Sync.State;

namespace BrataNia.Client.Sync
{
    public interface IDataSyncAgent
    {
        void SetCurrentSyncState(SyncState state);

        void Start();

        void Stop();
    }
}
