/*
 * Stores one matter and everything packaged with it from a single XML file loaded fully into
 * memory: the matter, its cards and persons, its document list, an optional folder tree, search
 * orders, an optional task list and optional appointments. The matter is saved first, and its
 * MatterGuid keys the document list and the appointments. Only the matter save receives the file's
 * NotifyNordeDor flag.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Helper;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
	internal class MatterPackageSyncFileHandler : SyncFileHandler
	{
		private readonly IMatterRepository _matterRepo;
		private readonly ICardRepository _cardRepo;
		private readonly IPersonRepository _personRepo;
		private readonly ISearchRepository _searchRepo;
		private readonly IAppointmentRepository _appointmentRepository;

		public MatterPackageSyncFileHandler() : this(null, null, null, null, null) { }

		public MatterPackageSyncFileHandler(IMatterRepository matterRepo,
											ICardRepository cardRepo,
											IPersonRepository personRepo,
											ISearchRepository searchRepo,
											IAppointmentRepository appointmentRepository)
			: base(SyncDataType.MatterPackage)
		{
			_matterRepo = matterRepo ?? new FileMatterRepository();
			_cardRepo = cardRepo ?? new FileCardRepository();
			_personRepo = personRepo ?? new FilePersonRepository();
			_searchRepo = searchRepo ?? new FileSearchRepository();
			_appointmentRepository = appointmentRepository ?? new FileAppointmentRepository();
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			var root = XElement.Load(file.SyncFileName);

			// Matter and Documents are read without a null check, while Folders, Tasks and
			// Appointments are stored only when present.
			var matterElement = root.Find("Matter");
			var matter = new Matter(matterElement);
			_matterRepo.Save(matter, file.NotifyNordeDor);

			// The path runs Cards then Card, so only Card elements under a Cards element are
			// picked up; the Persons and Searches paths work the same way.
			var cardsElement = root.FindMany("Cards/Card");
			foreach (var cardElement in cardsElement)
			{
				var card = new Card(cardElement);
				_cardRepo.Save(card);
			}

			var personsElement = root.FindMany("Persons/Person");
			foreach (var personElement in personsElement)
			{
				var person = new Person(personElement);
				_personRepo.Save(person);
			}

			var documentsElement = root.Find("Documents");
			// The document list is tied to this matter and saved from the Documents element before
			// any search entries are added to it.
			MatterDocList docList = new MatterDocList(matter.MatterGuid);
			docList.Save(documentsElement);

			var foldersElement = root.Find("Folders");
			if (foldersElement != null)
			{
				var folder = new MatterDocFolder(foldersElement);
				_matterRepo.SaveMatterDocFolder(folder);
			}

			var searchesElement = root.FindMany("Searches/Search");
			foreach (var searchElement in searchesElement)
			{
				var searchOrder = new SearchOrder(searchElement);
				_searchRepo.SaveSearchOrder(searchOrder);
				// Each search order also becomes a document-list entry, added through AddOrReplace
				// on the list created above.
				docList.AddOrReplace(MatterDocListEntry.FromSearchOrder(searchOrder));
			}

			var tasksElement = root.Find("Tasks");
			if (tasksElement != null)
			{
				_matterRepo.SaveTaskList(new TaskList(tasksElement));
			}

			var appointmentsElement = root.Find("Appointments");
			if (appointmentsElement != null)
			{
				_appointmentRepository.SaveMatterAppointments(matter.MatterGuid, appointmentsElement);
			}

			ILog logger = LogManager.GetLogger("MatterPackageSyncFileHandler");
			logger.Debug("matter package OK");
		}
	}
}
