/*
 * Single-operation contract for checking whether a newer application version exists.
 */
namespace BrataNia.Client.Sync
{
    public interface IAppUpgradeManager
    {
        void CheckNewVersion();
    }
}
