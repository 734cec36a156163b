/*
 * Contract for checking whether the desktop is running and for reloading the session.
 */
namespace BrataNia.Client.Sync.Helper
{
    public interface IRunningProcess
    {
        bool IsDesktopRunning();
        void ReloadSession();
    }
}
