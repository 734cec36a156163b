/*
 * Routes incoming sync files to handlers by their sync data type. A single, eagerly created
 * instance subscribes to SyncFileReceivedEvent in its constructor. Files raised as events, as well
 * as those passed to HandleSyncFile directly, reach the fixed handler list, and every handler
 * whose CanHandle accepts the file's type runs, in list order.
 */
using log4net;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Model;
using BrataNia.Contracts.DataContracts;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BrataNia.Client.Sync
{
    public class SyncFileManager : ISyncFileManager
    {
        /// <summary>
        /// The constructor runs once, when this static field is initialized, so the event
        /// subscription exists only once and GetInstance always returns the same object.
        /// </summary>
        private static readonly SyncFileManager instance = new SyncFileManager();

        public static SyncFileManager GetInstance()
        {
            return instance;
        }

        /// <summary>
        /// The handler list is a field initializer, so it is filled before the constructor body
        /// subscribes to the event; a handler's position decides its order when several accept one
        /// type.
        /// </summary>
        readonly List<SyncFileHandler> _handlers = new List<SyncFileHandler>()
        {
          new AdminDataSyncFileHandler(),
          new BaseDataSyncFileHandler(),
          new ContainersSyncFileHandler(),
          new StanderContainerSyncFileHandler(),
          new MatterCardPersonListsSyncFileHandler(),
          new MatterCategoriesSyncFileHandler(),
          new MatterTypesSyncFileHandler(),
          new PrecedentProfilesSyncFileHandler(),
          new CustomPrecedentsSyncFileHandler(),
          new LocalPrecedentChangeSyncFileHandler(),
          new SearchOrdersSyncFileHandler(),
          new MatterPackageSyncFileHandler(),
          new TableSyncFileHandler(),
          new CardPackageSyncFileHandler(),
          new TaskTemplateSyncFileHandler(),
          new TimesheetDataSyncFileHandler(),
          new DocsConversionSyncFileHandler(),
          new RecurringMatterSyncFileHandler(),
          new MailingSyncFileHandler(),
          new ReportingGroupListSyncFileHandler(),
          new BillingCategoryListSyncFileHandler(),
          new AccPreferencesSyncFileHandler(),
          new OptionsXmlSyncFileHandler()
        };

        readonly ILog _log;
        private SyncFileManager()
        {
            DomainEvents.Subscribe<SyncFileReceivedEvent>(OnSyncFileReceived);
            _log = LogManager.GetLogger("SyncFileManager");
        }

        protected void OnSyncFileReceived(SyncFileReceivedEvent e)
        {
            _log.Debug("handling sync file " + e.File.SyncFileName);
            HandleSyncFile(e.File);
        }

        public void HandleSyncFile(SyncFile syncFile)
        {
            SyncDataType fileType = syncFile.GetSyncType();
            _log.Debug("recieved sync file of type " + fileType.ToString());
            bool hasHandler = false;
            foreach (SyncFileHandler handler in _handlers.Where(h => h.CanHandle(fileType)))
            {
                hasHandler = true;
                handler.Handle(syncFile);
            }
            // A type that no handler accepts is only logged; the file is not otherwise processed.
            if (!hasHandler)
            {
                _log.Error("no handler registered for sync file type " + fileType.ToString());
            }
        }
    }
}
