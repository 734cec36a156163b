/*
 * Streams each Mailing element from a mailings sync file, turns it into a Mailing model and saves
 * it with the file's NotifyNordeDor flag. The repository comes from the object builder unless one
 * is passed in.
 */
using BrataNia.Common.Xml;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using log4net;
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Handler
{
	internal class MailingSyncFileHandler : SyncFileHandler
	{
		private readonly IMailingRepository _repository;

		public MailingSyncFileHandler() : this(null) { }

		public MailingSyncFileHandler(IMailingRepository repository)
			: base(Contracts.DataContracts.SyncDataType.Mailings)
		{
			_repository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IMailingRepository>();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			using (XElementReader reader = new XElementReader(file.SyncFileName, "Mailing"))
			{
				while (reader.Read())
				{
					var mailing = new Mailing(reader.Current);
					// Each mailing is stored as soon as it is read, so earlier mailings stay saved
					// if a later one fails.
					_repository.Save(mailing, file.NotifyNordeDor);
				}
			}

			ILog logger = LogManager.GetLogger("MailingSyncFileHandler");
			logger.Debug("mailings OK");
		}
	}
}
