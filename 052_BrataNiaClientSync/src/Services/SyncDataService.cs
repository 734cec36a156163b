/*
 * Moves client records to and from a remote sync backend. Saves are sent as XML payloads through a
 * command-service proxy, and reads come back through a query-service proxy. Both proxies are
 * created in the constructor, and each one is replaced when its channel faults. Each save takes
 * the token from the current context, turns the record's XML into a string, and tags it with a
 * SyncDataType and an id. Reads that return files download a zip into the sync folder, extract it,
 * and delete the archive.
 */
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Services
{
    internal class SyncDataService : ISyncDataService, IDisposable
    {
        /// <summary>
        /// Communication-object views of the two proxies, kept so the Faulted handlers can abort
        /// the broken channel before building a new one.
        /// </summary>
        private ICommunicationObject _queryComm;
        private ICommunicationObject _commandComm;

        private IQueryService _queryService;
        private ICommandService _commandService;
        /// <summary>
        /// Null means SyncFolder falls back to the current context's storage folder on every
        /// access.
        /// </summary>
        private readonly string _syncFolder;
        public SyncDataService() : this(null) { }

        public SyncDataService(string syncFolder)
        {
            _syncFolder = syncFolder;
            InitQueryService();
            InitCommandService();
        }

        private void InitQueryService()
        {
            // The proxy must implement ICommunicationObject; otherwise the as cast yields null and
            // the subscription on the next line throws.
            _queryService = new ProxyFactory().CreateQueryServiceProxy();

            _queryComm = _queryService as ICommunicationObject;
            _queryComm.Faulted += QueryCommFaulted;
        }
        
        private void InitCommandService()
        {
            _commandService = new ProxyFactory().CreateCommandServiceProxy();

            _commandComm = (ICommunicationObject)_commandService;
            _commandComm.Faulted += CommandCommFaulted;
        }

        /// <summary>
        /// Resolved on each access, so a service built with null follows whatever storage folder
        /// the current context holds at the time of the call.
        /// </summary>
        private string SyncFolder => _syncFolder ?? ContextManager.CurrentContext.Storage.SyncFolder;

        /// <summary>
        /// A faulted WCF channel cannot be closed normally, so it is aborted and a fresh proxy is
        /// built and subscribed. Later calls use the new _queryService.
        /// </summary>
        private void QueryCommFaulted(object sender, EventArgs e)
        {
            _queryComm.Abort();
            InitQueryService();
        }
        
        private void CommandCommFaulted(object sender, EventArgs e)
        {
            _commandComm.Abort();
            InitCommandService();
        }

        /// <summary>
        /// Sync the person
        /// </summary>
        public void SyncPerson(Person person)
        {
            // The token is read from the current context on every call and not cached, so a
            // changed context applies to the next save.
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = person.Data.ToString(), Type = SyncDataType.Person, Id = person.PersonGuid };

            // Each call sends a fresh request id, so two saves of the same person go out as
            // distinct requests. Compare the Guid.Empty request id used for containers and custom
            // precedents.
            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncDocument(Model.Document document)
        {
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = document.Data.ToString(), Type = SyncDataType.Document, Id = document.DocumentGuid };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

		public void SyncRecurringMatter(RecurringMatter recurringMatter)
		{
			var token = ContextManager.CurrentContext.Token;
			var syncData = new XmlSyncData { SyncXml = recurringMatter.Data.ToString(), Type = SyncDataType.RecurringMatter, Id = recurringMatter.RecurringMatterId };

			_commandService.SaveUserData(token, Guid.NewGuid(), syncData);
		}

		public void SyncMailing(Mailing mailing)
		{
			var token = ContextManager.CurrentContext.Token;
			var syncData = new XmlSyncData { SyncXml = mailing.Data.ToString(), Type = SyncDataType.Mailing, Id = mailing.MailingId };

			_commandService.SaveUserData(token, Guid.NewGuid(), syncData);
		}
        public void SyncCard(Model.Card card)
        {
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = card.Data.ToString(), Type = SyncDataType.Card, Id = card.CardGuid };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncMatter(Model.Matter matter)
        {
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = matter.Data.ToString(), Type = SyncDataType.Matter, Id = matter.MatterGuid };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncPrecedentVersions(FirmPrecedentVersions firmPrecedentVersions)
        {
            var token = ContextManager.CurrentContext.Token;
            // The payload id is a new random Guid on every call, so no two pushes of precedent
            // versions share an id.
            var syncData = new XmlSyncData { SyncXml = firmPrecedentVersions.Data.ToString(), Type = SyncDataType.FirmPrecedentVersions, Id = Guid.NewGuid() };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncActivities(List<Model.Activity> activities)
        {
            var token = ContextManager.CurrentContext.Token;
            // All activities are wrapped under one Activities root element. An empty list sends
            // <Activities />, and a null list throws from Select.
            var data = new XElement("Activities", activities.Select(a => a.ToXml()));
            var syncData = new XmlSyncData { SyncXml = data.ToString(), Type = SyncDataType.Activity, Id = Guid.NewGuid() };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncMatterDocFolder(MatterDocFolder docFolder)
        {
            var token = ContextManager.CurrentContext.Token;
            // The folder is keyed by its matter id, not by an id of its own.
            var syncData = new XmlSyncData { SyncXml = docFolder.Data.ToString(), Type = SyncDataType.MatterDocFolder, Id = docFolder.MatterId };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncTask(Model.Task task)
        {
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = task.Data.ToString(), Type = SyncDataType.Task, Id = task.TaskId };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncAppointment(Model.Appointment appointment)
        {
            var token = ContextManager.CurrentContext.Token;
            // Unlike the other saves, the payload comes from ToXml() rather than a stored Data
            // element.
            var syncData = new XmlSyncData { SyncXml = appointment.ToXml().ToString(), Type = SyncDataType.Appointment, Id = appointment.AppointmentId };

            _commandService.SaveUserData(token, Guid.NewGuid(), syncData);
        }

        public void SyncLocalPrecedentChange(LocalPrecedentChange change)
        {
            _commandService.SaveUserData(
                ContextManager.CurrentContext.Token, Guid.NewGuid(),
                new XmlSyncData { SyncXml = change.Data.ToString(), Type = SyncDataType.LocalPrecedentChange, Id = change.PrefId });
        }

        public void SyncStaff(Staff staff)
        {
            _commandService.SaveUserData(
                ContextManager.CurrentContext.Token, Guid.NewGuid(),
                new XmlSyncData { SyncXml = staff.Data.ToString(), Type = SyncDataType.Staff, Id = staff.StaffId });
        }

        public void SyncFirmInfo(FirmInfo firm)
        {
            // The payload id is read from the Id attribute in the firm's XML rather than from a
            // typed property.
            _commandService.SaveUserData(
                ContextManager.CurrentContext.Token, Guid.NewGuid(),
                new XmlSyncData { SyncXml = firm.Data.ToString(), Type = SyncDataType.Firm, Id = XmlHelper.GetAttr<Guid>(firm.Data, "Id") });
        }

        public void SyncSearchOrder(SearchOrder searchOrder)
        {
            // The payload id is read from the RecordId value inside the order's XML through
            // XmlHelper.Get.
            _commandService.SaveUserData(
                ContextManager.CurrentContext.Token, Guid.NewGuid(),
                new XmlSyncData { SyncXml = searchOrder.Data.ToString(), Type = SyncDataType.SearchOrder, Id = XmlHelper.Get<Guid>(searchOrder.Data, "RecordId") });
        }

        public void SyncContainer(Container container)
        {
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = container.Data.ToString(), Type = SyncDataType.Precedent, Id = container.PrecedentId };

            // Containers are saved as SyncDataType.Precedent with Guid.Empty as the request id
            // instead of a fresh one.
            _commandService.SaveUserData(token, Guid.Empty, syncData);
        }

        public void SyncCustomPrecedent(CustomPrecedent customPrecedent)
        {
            var token = ContextManager.CurrentContext.Token;
            var syncData = new XmlSyncData { SyncXml = customPrecedent.Data.ToString(), Type = SyncDataType.CustomPrecedent, Id = customPrecedent.CustomPrecedentGuid };

            _commandService.SaveUserData(token, Guid.Empty, syncData);
        }

        public Precedent GetPrecedent(AccessToken token, string precedentId, Guid requestId)
        {
            // The result is cast to XmlSyncData, so any other sync data type throws
            // InvalidCastException.
            var queryResult = _queryService.QueryData(token, SyncDataType.Precedent, precedentId);

            return new Precedent(XElement.Parse(((XmlSyncData)queryResult).SyncXml));
        }

        public SuburbList GetSuburbList(AccessToken token)
        {
            // Suburb data comes back as a file reference rather than inline XML, so the query key
            // is null and the result is cast to FileSyncData.
            var fileSyncData = (FileSyncData)_queryService.QueryData(token, SyncDataType.Suburb, null);

            var compressionService = new CompressionService();
            var fileName = Path.GetFileName(fileSyncData.File);
            // Path.GetFileName returns null only when File is null. For example, a File value of
            // "x/suburbs.zip" becomes SyncFolder/suburbs.zip.
            if (fileName == null)
            {
                throw new InvalidOperationException("invalid sync data file " + fileSyncData.File);
            }

            var zipFile = Path.Combine(SyncFolder, fileName);
            var fileSync = new SyncFileService();
            fileSync.DownloadFile(token.FirmId, fileSyncData.File, zipFile);

            // The Unzip result is not checked here. The archive must hold exactly one entry,
            // because Single throws on zero or several.
            compressionService.Unzip(zipFile, SyncFolder, true);
            var unzipFileName = compressionService.GetEntries(zipFile).Single();
            // The entry name is read before the zip is deleted, and the extracted XML is left in
            // SyncFolder.
            FileHelper.TryDeleteOnce(zipFile);

            return new SuburbList(XElement.Load(Path.Combine(SyncFolder, unzipFileName)));
        }

        public XElement GetWordTemplate(AccessToken token, string id)
        {
            var queryResult = (XmlSyncData)_queryService.QueryData(token, SyncDataType.WordTemplate, id);

            return XElement.Parse(queryResult.SyncXml);
        }

        public XElement GetTimesheetData(AccessToken token)
        {
            // Timesheet data is queried with the fixed key "timesheet".
            var queryResult = _queryService.QueryData(token, SyncDataType.Timesheet, "timesheet");
            // Checking the type first gives a clear exception message instead of an
            // InvalidCastException.
            if (queryResult is XmlSyncData)
            {
                return ((XmlSyncData)queryResult).GetXml();
            }

            throw new Exception("incorrect sync data type for timesheet data");

        }

        public Model.Document GetDocument(AccessToken token, Guid documentId, Guid requestId)
        {
            var queryResult = _queryService.QueryData(token, SyncDataType.Document, documentId);

            if (queryResult is XmlSyncData)
            {
                return new Model.Document(((XmlSyncData)queryResult).GetXml());
            }
            throw new Exception("Unknown sync data ");
        }

        public SearchOrder GetSearchOrder(AccessToken token, Guid searchId, Guid requestId)
        {
            var queryResult = _queryService.QueryData(token, SyncDataType.SearchOrder, searchId);

            if (queryResult is XmlSyncData)
            {
                return new SearchOrder(((XmlSyncData)queryResult).GetXml());
            }
            throw new Exception("Unknown sync data ");
        }

        public DocumentHistoryList GetDocumentHistory(AccessToken token, Guid documentId, Guid requestId)
        {
            var queryResult = _queryService.QueryData(token, SyncDataType.DocumentHistory, documentId);

            return new DocumentHistoryList(((XmlSyncData)queryResult).GetXml());
        }

        public void SyncBranchInfo(BranchInfo branchInfo)
        {
            // Branch info goes through SaveAdminData under the section name "BranchInfo", not as
            // an XmlSyncData payload.
            _commandService.SaveAdminData(ContextManager.CurrentContext.Token, "BranchInfo", branchInfo.Data.ToString());
        }

        public void SyncTaskTemplates(UserDefinedTaskList taskList)
        {
            var syncData = new XmlSyncData { SyncXml = taskList.Data.ToString(), Type = SyncDataType.UserDefinedTaskList, Id = taskList.TaskListId };
            // Like containers, task lists are saved with Guid.Empty as the request id.
            _commandService.SaveUserData(ContextManager.CurrentContext.Token, Guid.Empty, syncData);
        }

        public void Dispose()
        {
        }

        public XElement GetWordTemplateVersionList(AccessToken token)
        {
            var queryResult = (XmlSyncData)_queryService.QueryData(token, SyncDataType.WordTemplateVersion, null);

            return XElement.Parse(queryResult.SyncXml);
        }

        public XElement GetMatterDocList(AccessToken token, Guid matterId, Guid requestId)
        {
            // The cast throws if the query returns anything other than XmlSyncData.
            var queryResult = (XmlSyncData)_queryService.QueryData(token, SyncDataType.MatterDocList, matterId);
            var matterDocList = queryResult.GetXml();
            return matterDocList;
        }

        public List<SyncFile> GetTables(AccessToken token, List<string> tableIds, Guid requestId, out bool hasBrokenTables)
        {
            // The flag is set before the try and stays false unless an inner table archive fails
            // to extract.
            hasBrokenTables = false;

            // Naming the outer archive after the request id keeps requests with different ids from
            // writing to the same file.
            var zipFileName = Path.Combine(SyncFolder, $"{requestId}.zip");

            try
            {
                var tables = new List<SyncFile>();
                var compressionService = new CompressionService();
                var fileSync = new SyncFileService();
                // All requested tables arrive as one outer zip, and each entry inside it is itself
                // a zip holding one table.
                fileSync.DownloadTables(token.FirmId, tableIds, zipFileName);

                // Entries are listed before extraction so the loop knows which inner archives were
                // just written to SyncFolder.
                var zipFileEntries = compressionService.GetEntries(zipFileName);
                // If the outer archive fails to extract, the whole call fails. The finally block
                // still removes the outer zip.
                if (!compressionService.Unzip(zipFileName, SyncFolder, true))
                {
                    throw new Exception("Failed to unzip file " + zipFileName + " with tables");
                }
                foreach (var tableZip in zipFileEntries)
                {
                    var file = Path.Combine(SyncFolder, tableZip);
                    // A bad inner archive marks the result as broken, deletes that file, and lets
                    // the other tables through. For example, three tables with one bad gives two
                    // SyncFiles and hasBrokenTables true.
                    if (!compressionService.Unzip(file, SyncFolder, true))
                    {
                        hasBrokenTables = true;
                        FileHelper.TryDelete(file);
                        continue;
                    }
                    // Each inner archive is expected to extract to its own base name with an .xml
                    // extension, so Clients.zip becomes Clients.xml.
                    var tableFile = Path.ChangeExtension(file, ".xml");
                    FileHelper.TryDeleteOnce(file);
                    tables.Add(new SyncFile(tableFile, null, true));
                }
                return tables;
            }
            finally
            {
                // Runs on success and on any exception, so the outer archive never stays in
                // SyncFolder once the call ends.
                FileHelper.TryDeleteOnce(zipFileName);
            }
        }

    }
}
