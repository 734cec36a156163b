/*
 * Loads the whole matter-categories sync file with XmlFile.ExclusiveRead, takes its
 * MatterCategories element and saves it as a single MatterCategoryList, passing the file's
 * NotifyNordeDor flag.
 */
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
	internal class MatterCategoriesSyncFileHandler : SyncFileHandler
	{
		private readonly IMatterTypeRepository _repo;

		public MatterCategoriesSyncFileHandler() : this(null) { }
		public MatterCategoriesSyncFileHandler(IMatterTypeRepository repo) : base(SyncDataType.MatterCategories)
		{
			_repo = repo ?? new FileMatterTypeRepository();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			var xml = XmlFile.ExclusiveRead(file.SyncFileName).Find("MatterCategories");
			// Unlike the streaming handlers, this one builds the category list and saves it as one
			// object.
			_repo.SaveMatterCategoryList(new MatterCategoryList(xml), file.NotifyNordeDor);

			ILog logger = LogManager.GetLogger("MatterCategoriesSyncFileHandler");
			logger.Debug("matter categories OK");
		}
	}
}
