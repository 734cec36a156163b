/*
 * Streams the elements named BillingCategories out of a billing-category sync file and hands each
 * one, unchanged, to the option repository as a section to add or update, together with the file's
 * NotifyNordeDor flag.
 */
using log4net;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Handler
{
	internal class BillingCategoryListSyncFileHandler : SyncFileHandler
	{
		private readonly IOptionRepository _optionRepository;
		private readonly ILog _logger;

		public BillingCategoryListSyncFileHandler() : this(null) { }

		public BillingCategoryListSyncFileHandler(IOptionRepository optionRepository)
			: base(SyncDataType.BillingCategoryList)
		{
			// Without an injected repository, a new OptionRepository is used.
			_optionRepository = optionRepository ?? new OptionRepository();
			_logger = LogManager.GetLogger("BillingCategoryListSyncFileHandler");
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			using (XElementReader reader = new XElementReader(file.SyncFileName, "BillingCategories"))
			{
				while (reader.Read())
				{
					_optionRepository.AddOrUpdateSection(reader.Current, file.NotifyNordeDor);
				}
			}

			_logger.Debug("Billing Category List Ok");
		}
	}
}
