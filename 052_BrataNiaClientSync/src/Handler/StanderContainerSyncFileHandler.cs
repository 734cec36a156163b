/*
 * Imports standard containers from a sync file. Each Precedent element is turned into a
 * StandardContainer and saved immediately, passing along the file's NotifyNordeDor flag.
 */
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using log4net;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Handler
{
    internal class StanderContainerSyncFileHandler : SyncFileHandler
    {
        private readonly IContainerRepository _repo;

        public StanderContainerSyncFileHandler()
            : this(null)
        {
        }

        public StanderContainerSyncFileHandler(IContainerRepository repo)
            : base(SyncDataType.StandardContainer)
        {
            // A null repository falls back to the file-backed container repository.
            _repo = (repo ?? new FileContainerRepository());
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            using (var xnReader = new XElementReader(file.SyncFileName, "Precedent"))
            {
                while (xnReader.Read())
                {
                    // The element name read is Precedent, but each element becomes a
                    // StandardContainer.
                    var container = new StandardContainer(xnReader.Current);
                    _repo.SaveStandardContainer(container, file.NotifyNordeDor);
                }
            }
            LogManager.GetLogger("StandardContainerSyncFileHandler").Debug(@"standard containers OK");
        }
    }
}
