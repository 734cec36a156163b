/*
 * Turns the syncfile string into a SyncDataType.
 */
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Handler
{
    public interface ISyncTypeParser
    {
        SyncDataType Parse(string syncfile);
    }
}
