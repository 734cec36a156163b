/*
 * Stores custom precedents in two passes. Each CustomPrecedent element is saved on its own while a
 * list entry derived from it is collected, and after the whole file is read, all collected entries
 * are written to the precedent list in one call.
 */
using System.Collections.Generic;
using log4net;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Handler
{
	internal class CustomPrecedentsSyncFileHandler : SyncFileHandler
	{
		private readonly ICustomPrecedentRepository _customPrecedentRepository;

		public CustomPrecedentsSyncFileHandler() : this(null) { }

		public CustomPrecedentsSyncFileHandler(ICustomPrecedentRepository customPrecedentRepository)
			: base(SyncDataType.CustomPrecedent)
		{
			_customPrecedentRepository = customPrecedentRepository ?? new FileCustomPrecedentRepository();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			using (XElementReader reader = new XElementReader(file.SyncFileName, "CustomPrecedent"))
			{
				List<CustomPrecedentListEntry> entriesToAdd = new List<CustomPrecedentListEntry>();
				while (reader.Read())
				{
					CustomPrecedent customPrecedent = new CustomPrecedent(reader.Current);
					_customPrecedentRepository.SaveCustomPrecedent(customPrecedent);

					CustomPrecedentListEntry entry = customPrecedent.CreateListEntry();

					entriesToAdd.Add(entry);
				}
				// Runs once per file; if reading or saving throws part way, earlier precedents
				// stay saved but none of their entries reach the list.
				_customPrecedentRepository.SaveToList(entriesToAdd);
			}

			ILog logger = LogManager.GetLogger("CustomPrecedentsSyncFileHandler");
			logger.Debug("custom precedents OK");
		}
	}
}
