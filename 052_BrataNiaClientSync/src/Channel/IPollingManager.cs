/*
 * Start and Stop contract shared by both polling managers; IsEnabled reflects domain-event
 * toggles, not whether Start was called.
 */
namespace BrataNia.Client.Sync.Channel
{
    public interface IPollingManager
    {
        void Start();
        void Stop();
        bool IsEnabled { get; }
        
    }
}
