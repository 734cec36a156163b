/*
 * Handles one SyncFile per call.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync
{
    public interface ISyncFileManager
    {
        void HandleSyncFile(SyncFile syncFile);
    }
}
