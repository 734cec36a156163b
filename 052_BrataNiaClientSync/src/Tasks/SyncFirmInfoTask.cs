/*
 * Syncs firm information from one Firm.xml file in an admin Send folder rather than from a
 * repository queue. GetNext reads the file with XmlFile.ExclusiveRead and wraps it in a FirmInfo.
 * TrySync passes a new FirmInfo built over the same XML to the data service. OnSuccess and
 * OnFailure both try to delete Firm.xml, so a failed file is dropped rather than kept for another
 * attempt.
 */
using System.IO;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Services;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Tasks
{
    internal class SyncFirmInfoTask : AbstractSyncTask<XElement>
    {
        private readonly ISyncDataService _dataService;
        /// <summary>
        /// When this is null, SendFolder reads the admin folder from the current context on every
        /// access.
        /// </summary>
        private readonly string _adminFolder;

        public SyncFirmInfoTask(ISyncDataService dataService, string adminFolder) : base("SyncFirmInfoTask")
        {
            _dataService = dataService ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncDataService>();
            this._adminFolder = adminFolder;
        }
        public SyncFirmInfoTask() : this(null,null)
        {
           
        }

        protected override BaseData<XElement> GetNext()
        {
            // A missing Send folder or a missing Firm.xml both give null, meaning there is no firm
            // info to offer.
            if (!Directory.Exists(SendFolder))
            {
                return null;
            }

            var filename = Path.Combine(SendFolder, "Firm.xml");
            if (!File.Exists(filename))
            {
                return null;
            }

            return new FirmInfo(XmlFile.ExclusiveRead(filename));
        }

        private string SendFolder
        {
            get
            {
                // Example: with adminFolder set to C:\Admin, the Send folder is C:\Admin\Send, and
                // Firm.xml is looked for at C:\Admin\Send\Firm.xml.
                return _adminFolder == null
                    ? Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "Send")
                    : Path.Combine(_adminFolder, "Send");
            }
        }
        protected override void OnSuccess(BaseData<XElement> data)
        {
            FileHelper.TryDelete(Path.Combine(SendFolder, "Firm.xml"));
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            FileHelper.TryDelete(Path.Combine(SendFolder, "Firm.xml"));
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            _dataService.SyncFirmInfo(new FirmInfo(data.Data));
        }
    }
}
