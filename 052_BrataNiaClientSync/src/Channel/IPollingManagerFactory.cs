/*
 * Hands out the long-polling manager and the regular-polling manager.
 */
namespace BrataNia.Client.Sync.Channel
{
    public interface IPollingManagerFactory
    {
        IPollingManager GetLongPollingManager();
        IPollingManager GetRegularPollingManager();
    }
}
