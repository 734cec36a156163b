/*
 * Stores a card package. The file is read with XmlFile.ExclusiveRead, each Person under the
 * Persons element is saved to the person repository, and then the Card element is saved to the
 * card repository. Unlike most handlers here, this one passes no NotifyNordeDor flag on.
 */
using System.Linq;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
	internal class CardPackageSyncFileHandler : SyncFileHandler
	{
		private readonly IPersonRepository _personRepo;
		private readonly ICardRepository _cardRepo;

		public CardPackageSyncFileHandler() : this(null, null) { }

		public CardPackageSyncFileHandler(ICardRepository cardRepo, IPersonRepository personRepo) : base(SyncDataType.CardPackage)
		{
			_personRepo = personRepo ?? new FilePersonRepository();
			_cardRepo = cardRepo ?? new FileCardRepository();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			var root = XmlFile.ExclusiveRead(file.SyncFileName);

			var cardElement = root.Find("Card");
			var personsElement = root.Find("Persons");

			if (personsElement != null)
			{
				personsElement.Remove();
				// Persons are built lazily as the foreach enumerates, so each one is constructed
				// and saved before the next is parsed.
				var personList = personsElement.FindMany("Person")
					.Select(pxml => new { pxml, person = new Person(pxml) })
					.Select(a => a.person);
				foreach (var person in personList)
				{
					_personRepo.Save(person);
				}
			}

			_cardRepo.Save(new Card(cardElement));

			ILog logger = LogManager.GetLogger("CardPackageSyncFileHandler");
			logger.Debug("card package OK");
		}
	}
}
