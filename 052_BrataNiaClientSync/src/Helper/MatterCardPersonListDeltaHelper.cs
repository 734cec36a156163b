/*
 * Brings the local matter, card and person lists up to date from a server delta. ProcessDelta asks
 * the query service for a delta package for the given row versions, downloads the package file
 * into the sync folder, unzips it there and streams the first zip entry as XML. Each MatterList,
 * CardList or PersonList element is lifted out whole, renamed and merged into its repository; the
 * rest of the file is only read past. Any dependency not passed to the constructor is created with
 * a default.
 */
using log4net;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using Leap.Common.XmlHelper;

namespace BrataNia.Client.Sync.Helper
{
	public class MatterCardPersonListDeltaHelper : IMatterCardPersonListDeltaHelper
	{
		private readonly IQueryService _queryService;
		private readonly ISyncFileService _fileService;
		private readonly ICompressionService _compressionService;
		private readonly IMatterListRepository _matterListRepository;
		private readonly ICardRepository _cardRepository;
		private readonly IPersonRepository _personRepository;
		private readonly ILog _log;

		/// <summary>
		/// Every dependency is null here, so the other constructor builds all the defaults,
		/// including a query service proxy.
		/// </summary>
		public MatterCardPersonListDeltaHelper():this(null, null, null, null, null, null)
		{            
		}

        public MatterCardPersonListDeltaHelper(IQueryService queryService,
                                               ISyncFileService fileService,
                                               ICompressionService compressionService,
                                               IMatterListRepository matterListRepository,
                                               ICardRepository cardRepository,
                                               IPersonRepository personRepository)
		{
            _queryService = queryService ?? new ProxyFactory().CreateQueryServiceProxy();
            _fileService = fileService ?? new SyncFileService();
            _compressionService = compressionService ?? new CompressionService();
            _matterListRepository = matterListRepository ?? new FileMatterListRepository();
            _cardRepository = cardRepository ?? new FileCardRepository();
            _personRepository = personRepository ?? new FilePersonRepository();
            _log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        }

        /// <summary>
        /// processes the UserDataListVersion contract element to:
        /// - get a delta by requesting it via the Api
        /// - processes the returned data to merge it with the current data
        /// </summary>
        /// <param name="userDataListVersion"></param>
        public void ProcessDelta(UserDataListVersion userDataListVersion)
		{
			_log.Debug(string.Format("Processing delta from MatterRowVersion: {0}, CardRowVersion: {1}, PersonRowVersion: {2}",
				userDataListVersion.MatterRowVersion,
				userDataListVersion.CardRowVersion,
				userDataListVersion.PersonRowVersion));

			// The download and unzip finish before parsing starts, because HandleSyncFile reads
			// the extracted file from disk.
			var syncFile = DownloadSyncFile(userDataListVersion);

			HandleSyncFile(syncFile);
		}

		private SyncFile DownloadSyncFile(UserDataListVersion userDataListVersion)
        {
            var accessToken = ContextManager.CurrentContext.Token;
            // The result is cast to FileSyncData; any other type throws InvalidCastException here.
            var package = (FileSyncData)_queryService.GetResyncPackageDelta(accessToken, userDataListVersion);
            var tempFolder = ContextManager.CurrentContext.Storage.SyncFolder;
            var fileName = System.IO.Path.GetFileName(package.File);
            // Only the file name of package.File is kept, so pkg/delta.zip lands as
            // SyncFolder\delta.zip.
            var targetFile = System.IO.Path.Combine(tempFolder, fileName);
            _fileService.DownloadFile(accessToken.FirmId, package.File, targetFile);

            // Entry names are read before unzipping. The first one becomes the sync file; any
            // further entries are extracted but not read here.
            var zipEntryNames = _compressionService.GetEntries(targetFile);

            _compressionService.Unzip(targetFile, tempFolder, true);
            _log.Debug("Downloaded resync package delta file.");

            // First throws if the archive has no entries.
            return new SyncFile(System.IO.Path.Combine(tempFolder, zipEntryNames.First()));
        }

        /// <summary>
        /// process the sync file, merge all records in the sync file into the local datacache
        /// </summary>
        /// <param name="syncFile"></param>
        private void HandleSyncFile(SyncFile syncFile)
        {
            // Streams the file in place of loading it whole; only the three list elements are
            // built as trees.
            using (var reader = new XmlTextReader(syncFile.SyncFileName))
            {
                while (reader.Read())
                {
                    // The three checks run in turn on one pass, because ReadOuterXml leaves the
                    // reader on the node after the element, and the next check inspects that node
                    // before Read moves on.
                    if (reader.Name == "MatterList" && reader.NodeType == XmlNodeType.Element)
                    {
                        HandleMatterList(reader);
                    }

                    if (reader.Name == "CardList" && reader.NodeType == XmlNodeType.Element)
                    {
                        HandleCardList(reader);
                    }

                    if (reader.Name == "PersonList" && reader.NodeType == XmlNodeType.Element)
                    {
                        HandlePersonList(reader);
                    }
                }
            }
        }

        private void HandleMatterList(XmlReader xmlReader)
        {
            // ReadOuterXml returns the element with all its children and advances the reader past
            // its end tag.
            var element = XElement.Parse(xmlReader.ReadOuterXml());
            // Only the root name changes, from MatterList to Matters; the children stay as
            // received.
            element.Name = "Matters";
            var matterList = new AllMatterList(element);

            _matterListRepository.MergeMatterList(matterList);
        }

        private void HandleCardList(XmlReader xmlReader)
        {
            var element = XElement.Parse(xmlReader.ReadOuterXml());
            // Renames the CardList root to Cards before building the CardList.
            element.Name = "Cards";
            var cardList = new CardList(element);

            _cardRepository.MergeCardList(cardList);
        }

        private void HandlePersonList(XmlReader xmlReader)
        {
            var element = XElement.Parse(xmlReader.ReadOuterXml());
            // Renames the PersonList root to Persons before building the PersonList.
            element.Name = "Persons";
            var personList = new PersonList(element);

            _personRepository.MergePersonList(personList);
        }
    }
}
