/*
 * Imports recurring matters from a sync file. Each RecurringMatter element is turned into a model
 * object and saved as soon as it is read, together with the file's NotifyNordeDor flag.
 */
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
    internal class RecurringMatterSyncFileHandler : SyncFileHandler
    {
        private readonly IRecurringMatterRepository _recurringMatterRepo;

        public RecurringMatterSyncFileHandler()
            : this(null)
        {
        }

        public RecurringMatterSyncFileHandler(IRecurringMatterRepository recurringMatterRepo)
            : base(SyncDataType.RecurringMatter)
        {
            // Without an injected repository, this handler resolves one from the object builder
            // container instead of constructing a file repository itself.
            _recurringMatterRepo = recurringMatterRepo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IRecurringMatterRepository>();
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var xnReader = new XElementReader(file.SyncFileName, "RecurringMatter"))
            {
                while (xnReader.Read())
                {
                    // Elements are saved one at a time, so if a later element fails, the earlier
                    // ones stay saved.
                    _recurringMatterRepo.Save(new RecurringMatter(xnReader.Current), file.NotifyNordeDor);
                }
            }
            LogManager.GetLogger("RecurringMatterSyncFileHandler").Debug(@"recurring matters OK");
        }
    }
}
