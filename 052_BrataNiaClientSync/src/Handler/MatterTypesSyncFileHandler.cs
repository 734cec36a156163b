/*
 * Streams MatterType elements, saving each one and gathering its list entry into a MatterTypes
 * element. It then saves that element as the matter-type list with the file's NotifyNordeDor flag.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
	internal class MatterTypesSyncFileHandler : SyncFileHandler
	{
		private readonly IMatterTypeRepository _repo;

		public MatterTypesSyncFileHandler(IMatterTypeRepository repo) : base(SyncDataType.MatterTypes)
		{
			_repo = repo ?? new FileMatterTypeRepository();
		}

		public MatterTypesSyncFileHandler() : this(null) { }

		protected override void HandleSyncFile(SyncFile file)
		{
			XElement collectionElement = new XElement("MatterTypes");
			using (XElementReader reader = new XElementReader(file.SyncFileName, "MatterType"))
			{
				while (reader.Read())
				{
					// A MatterType that fails is logged and skipped. Because its entry is added
					// before the save, a failing save still leaves its entry in the list.
					try
					{
						var matterType = new MatterType(reader.Current);
						var entry = matterType.CreateListEntry();
						collectionElement.Add(entry.Data);

						_repo.Save(matterType);
					}
					catch (Exception ex)
					{
						ILog logger = LogManager.GetLogger("MatterTypesSyncFileHandler");
						logger.Error(ex);
					}
				}
			}

			// Runs after the loop even if every element failed, in which case an empty list is
			// saved.
			_repo.SaveMatterTypeList(new MatterTypeList(collectionElement), file.NotifyNordeDor);

			ILog logger1 = LogManager.GetLogger("MatterTypesSyncFileHandler");
			logger1.Debug("matter types OK");
		}
	}
}
