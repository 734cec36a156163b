/*
 * Create always returns one shared DataSyncAgent, built on the first call; Lazy makes that
 * creation thread-safe.
 */
using System;

namespace BrataNia.Client.Sync
{
    public class SyncAgentFactory
    {
        public static IDataSyncAgent Create()
        {
            return _agent.Value;
        }

        private static readonly Lazy<IDataSyncAgent> _agent = new Lazy<IDataSyncAgent>(() => new DataSyncAgent());
    }
}
