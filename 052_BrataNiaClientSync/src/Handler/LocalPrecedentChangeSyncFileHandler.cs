/*
 * Reads each element named Local from a local-precedent-change sync file and saves it as a
 * LocalPrecedentChange. After the file is read, it adds all of them to the repository's list in
 * one call. The repository comes from the object builder unless one is injected.
 */
using System.Collections.Generic;
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using log4net;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Handler
{
	internal class LocalPrecedentChangeSyncFileHandler : SyncFileHandler
	{
		private readonly ILocalPrecedentChangeRepository _repository;
		/// <summary>
		/// Changing this name changes which elements of the sync file are imported.
		/// </summary>
		const string LocalPrecedentChangeElementName = "Local";

		public LocalPrecedentChangeSyncFileHandler() : this(null) { }

		public LocalPrecedentChangeSyncFileHandler(ILocalPrecedentChangeRepository repository)
			: base(Contracts.DataContracts.SyncDataType.LocalPrecedentChange)
		{
			_repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<ILocalPrecedentChangeRepository>();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			using (XElementReader reader = new XElementReader(file.SyncFileName, LocalPrecedentChangeElementName))
			{
				List<LocalPrecedentChange> localPrecedentChanges = new List<LocalPrecedentChange>();
				while (reader.Read())
				{
					LocalPrecedentChange localPrecedentChange = new LocalPrecedentChange(reader.Current);
					_repository.Save(localPrecedentChange);
					localPrecedentChanges.Add(localPrecedentChange);
				}
				// Also called when no Local elements were found, in which case it receives an
				// empty list.
				_repository.AddToList(localPrecedentChanges);
			}

			ILog logger = LogManager.GetLogger("LocalPrecedentChangeSyncFileHandler");
			logger.Debug("local precedent changes OK");
		}
	}
}
