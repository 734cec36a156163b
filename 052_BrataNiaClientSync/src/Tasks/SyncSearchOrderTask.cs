/*
 * Treats a folder of XML files as the queue of search orders to sync. GetNext reads one file into
 * a SearchOrder and records its path. On success that file is deleted. On failure it is moved into
 * a Poison subfolder.
 */
namespace BrataNia.Client.Sync.Tasks
{
    using System;
    using System.IO;
    using System.Linq;
    using Common.Utils;
    using Configuration;
    using Model;
    using BrataNia.Common.Xml;
    using Services;
    using System.Xml.Linq;

    public class SyncSearchOrderTask : AbstractSyncTask<XElement>
    {
        private readonly string _sendFolder;
        private readonly ISyncDataService _dataService;

        public SyncSearchOrderTask(ISyncDataService dataService, string sendFolder) : base("SyncSearchOrder")
        {
            _sendFolder = sendFolder;
            // Without an injected service, a SyncDataService is constructed directly rather than
            // resolved from a container.
            _dataService = dataService ?? new SyncDataService();
        }

        public SyncSearchOrderTask() : this(null, null)
        {
        }

        /// <summary>
        /// Recomputed on each access; with no folder given it is the current context's search
        /// folder plus "Send".
        /// </summary>
        private string SendFolder => _sendFolder ?? Path.Combine(ContextManager.CurrentContext.Storage.SearchFolder, "Send");

        private string PoisonFolder => Path.Combine(SendFolder, "Poison");

        protected override BaseData<XElement> GetNext()
        {
            if (!Directory.Exists(SendFolder))
            {
                return null;
            }
            // Only the first path that Directory.GetFiles returns is taken per call. A missing
            // folder or no XML files yields null.
            var searchFile = Directory.GetFiles(SendFolder, "*.xml").FirstOrDefault();
            if (searchFile != null)
            {
                // FileName is kept so OnSuccess and OnFailure can act on the same file later.
                return new SearchOrder(XmlFile.ExclusiveRead(searchFile)) {FileName = searchFile};
            }
            return null;
        }

        protected override void OnSuccess(BaseData<XElement> data)
        {
            FileHelper.TryDelete(((SearchOrder) data).FileName);
        }

        protected override void OnFailure(BaseData<XElement> data)
        {
            var order = (SearchOrder) data;
            if (!Directory.Exists(PoisonFolder))
            {
                Directory.CreateDirectory(PoisonFolder);
            }
            var fileName = Path.GetFileName(order.FileName);
            // Path.GetFileName returns null only for a null path.
            if (fileName == null) throw new InvalidOperationException("can not get search order file name");
            var target = Path.Combine(PoisonFolder, fileName);
            //don't delete on file move
            if (File.Exists(target))
            {
                // File.Move throws when the target exists, so an earlier poisoned file of the same
                // name is replaced by the newer one.
                File.Delete(target);
            }
            File.Move(order.FileName, target);
        }

        protected override void TrySync(BaseData<XElement> data)
        {
            // A safe cast with an explicit error, so a wrong item type fails inside TrySync with a
            // clear message.
            var searchOrder = data as SearchOrder;
            if (searchOrder == null)
            {
                throw new InvalidOperationException("SearchOrderSyncTask can only handle search orders");
            }
            Log.Info("sync search order " + searchOrder.OrderId);
            _dataService.SyncSearchOrder(searchOrder);
        }
    }
}
