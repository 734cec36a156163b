/*
 * Reports connectivity; RegularPollingManager calls it before each poll.
 */
namespace BrataNia.Client.Sync
{
    public interface INetworkManager
    {
        bool IsNetworkAvailable();
    }
}
