/*
 * Returns the process-wide singletons, so every call on every factory instance yields the same two
 * managers.
 */
namespace BrataNia.Client.Sync.Channel
{
    public class PollingManagerFactory : IPollingManagerFactory
    {
        public IPollingManager GetLongPollingManager()
        {
            return PubNubPollingManager.GetInstance();
        }
        public IPollingManager GetRegularPollingManager()
        {
            return RegularPollingManager.GetInstance();
        }
    }
}
