/*
 * Checks the server for a newer application version and, when an update is required, downloads the
 * setup file into the sync folder. CheckNewVersion sends the current version through a query proxy
 * and parses any non-blank XML reply into upgrade info. It stops if there is no reply or if
 * ForceUpdate returns false. The download runs on a task that the caller waits on, so
 * CheckNewVersion blocks until it finishes.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Task = System.Threading.Tasks.Task;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Client.Sync.Services;

namespace BrataNia.Client.Sync
{
    internal class AppUpgradeManager : IAppUpgradeManager
    {
        private readonly IProxyFactory _proxyFactory;
        private readonly ISyncFileService _fileService;

        public AppUpgradeManager(IProxyFactory proxyFactory, ISyncFileService fileService)
        {
            _proxyFactory = proxyFactory;
            _fileService = fileService;
        }

        public void CheckNewVersion()
        {
            var currentVersion = new GalneliaVersionInfo();
            var serverVersion = GetUpgradeInfo(currentVersion);

            if (serverVersion == null)
                return;

            if (!currentVersion.ForceUpdate(serverVersion))
                return;

            Task.Factory.StartNew(new Action(DownloadNewVersion)).Wait();
        }

        private AppUpgradeInfo GetUpgradeInfo(GalneliaVersionInfo currentVersion)
        {
            var queryProxy = _proxyFactory.CreateQueryServiceProxy();
            var upgradeInfo = queryProxy.CheckAppVersion(currentVersion.CurrentVersion);

            if (!string.IsNullOrWhiteSpace(upgradeInfo))
                return new AppUpgradeInfo(XElement.Parse(upgradeInfo));

            return null;
        }

        private void DownloadNewVersion()
        {
            var context = ContextManager.CurrentContext;
            // The download goes to a .part file and is renamed only after DownloadFile returns, so
            // the .exe name appears only once that call has completed; the old .exe is deleted
            // first because File.Move fails when the target exists.
            var filePartFileName = Path.Combine(context.Storage.SyncFolder, "galneliaSetup.part");
            var filename = Path.Combine(context.Storage.SyncFolder, "galneliaSetup.exe");

            if (File.Exists(filename)) File.Delete(filename);
            _fileService.DownloadFile(context.Token.FirmId, "", filePartFileName);
            File.Move(filePartFileName, filename);
        }
    }
}
