/*
 * Streams each Container element from a containers sync file, builds a Container model from it and
 * saves it through the container repository with the file's NotifyNordeDor flag. The repository
 * defaults to a file-based one.
 */
using log4net;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Handler
{
	internal class ContainersSyncFileHandler : SyncFileHandler
	{
		private readonly IContainerRepository _repo;

		public ContainersSyncFileHandler() : this(null) { }

		public ContainersSyncFileHandler(IContainerRepository repo) : base(SyncDataType.Containers)
		{
			_repo = repo ?? new FileContainerRepository();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			// Containers are read from elements named Container.
			using (XElementReader reader = new XElementReader(file.SyncFileName, "Container"))
			{
				while (reader.Read())
				{
					Container container = new Container(reader.Current);
					// Saving happens per element, so containers read before a failure stay stored.
					_repo.Save(container, file.NotifyNordeDor);
				}
			}

			ILog logger = LogManager.GetLogger("ContainersSyncFileHandler");
			logger.Debug("containers OK");
		}
	}
}
