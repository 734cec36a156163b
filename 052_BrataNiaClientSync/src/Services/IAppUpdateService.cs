/*
 * Given the current version string, returns an AppUpgradeInfo for the latest version.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Services
{
    public interface IAppUpdateService
    {
        AppUpgradeInfo GetLatestVersion(string currentVersion);
    }
}
