/*
 * Handles a full update (resync) request. Start and finish domain events surround the whole run,
 * and the finish event is raised even when a step throws. The handler gets a list of data files
 * from the query service's cached resync package. It downloads any docs-conversion file as is, and
 * downloads and unzips every Unknown-type package into the sync folder. Each extracted file goes
 * to the sync file manager. Accounting admin data, special fees and the content database are then
 * fetched through the base class.
 */
using BrataNia.Contracts.ServiceContracts;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Handler;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using FileHelper = BrataNia.Common.Utils.FileHelper;

namespace BrataNia.Client.Sync.Requests
{
    internal class ResyncRequestHandler : ResyncBaseRequestHandler
    {
        private readonly IResponseManager _responseManager;
        private readonly ICompressionService _compressionService;
        private readonly ISyncFileManager _syncFileManager;

        /// <summary>
        /// Nulls passed here are replaced by default implementations for the three fields below;
        /// the other nulls go to the base constructor unchanged.
        /// </summary>
        public ResyncRequestHandler() :
            this(null, null, null, null, null, null, null, null)
        {
        }

        private readonly ILog _log = LogManager.GetLogger("ResyncRequestHandler");

        /// <summary>
        /// Initializes a new instance of the <see cref="ResyncRequestHandler"/> class.
        /// </summary>
        /// <param name="responseManager">The response manager.</param>
        /// <param name="queryService">The query service.</param>
        /// <param name="fileService">The file service.</param>
        /// <param name="compressionService">The compression service.</param>
        public ResyncRequestHandler(IResponseManager responseManager, IQueryService queryService, ISyncFileService fileService, ICompressionService compressionService, ISyncFileManager syncFileManager,
            IAccountingDataRepository accountingDataRepository, ITimesheetRepository timesheetRepository, IContentDatabaseRepository contentDatabaseRepository)
            : base(queryService, fileService, accountingDataRepository, timesheetRepository, contentDatabaseRepository)
        {
            var syncFileFolder = ContextManager.CurrentContext.Storage.SyncFolder;
            // if the folder does not exist, it will be recreated to prevent accident 
            // delete of the folder
            if (!Directory.Exists(syncFileFolder))
            {
                Directory.CreateDirectory(syncFileFolder);
            }

            _responseManager = responseManager ?? new FileResponseManager();
            _compressionService = compressionService ?? new CompressionService();
            _syncFileManager = syncFileManager ?? SyncFileManager.GetInstance();
        }

        /// <summary>
        /// Determines whether this handler can handle the specified request.
        /// </summary>
        /// <param name="request">The request.</param>
        /// <returns>
        /// 	<c>true</c> if the handler this instance can handle the specified request; otherwise, <c>false</c>.
        /// </returns>
        public override bool CanHandle(Request request)
        {
            // Only the FullUpdate action is accepted; the request is still cast to ResyncRequest
            // in HandleRequest.
            return request.Header.Action == RequestAction.FullUpdate;
        }

        /// <summary>
        /// Gets the response manager.
        /// </summary>
        /// <value>The response manager.</value>
        protected override IResponseManager ResponseManager { get { return _responseManager; } }

        protected override ILog Log
        {
            get { return _log; }
        }

        /// <summary>
        /// Read from the current context on each access, so the downloads and unzips all use the
        /// context's folder at the time they run.
        /// </summary>
        private static string SyncFolder
        {
            get { return ContextManager.CurrentContext.Storage.SyncFolder; }
        }

        protected override void HandleRequest(Request request)
        {
            try
            {
                // The start event is raised inside the try so that the finally block's finish
                // event always pairs with it; exceptions still propagate to the caller after that
                // event.
                DomainEvents.RaiseEvent(new StartFullUpdateEvent());

                var resync = (ResyncRequest)request;
                // The list is materialized once because it is filtered twice below.
                var files = FetchDataFileList().ToList();
                // SingleOrDefault throws if the package lists more than one docs-conversion file,
                // which aborts the whole resync.
                var docsConversionDataFile = files.SingleOrDefault(df => df.DataType == SyncDataType.DocsConversionData);
                if (docsConversionDataFile != null)
                {
                    _log.Info("docsConversion file received " + docsConversionDataFile.Location);
                    // The docs-conversion file is handed over without unzipping and with its sync
                    // type set. An error here is not caught per file, so the remaining steps are
                    // skipped.
                    var docsConversionFile = DownloadSyncFile(resync.FirmId, docsConversionDataFile);
                    _syncFileManager.HandleSyncFile(new SyncFile(docsConversionFile).SetSyncType(SyncDataType.DocsConversionData));
                }

                // Only Unknown-type entries are downloaded and unzipped; every download and unzip
                // finishes before the first file is handled.
                var syncFiles = DownloadSyncFiles(resync.FirmId, files.Where(df => df.DataType == SyncDataType.Unknown));
                foreach (var syncFile in syncFiles)
                {
                    // A failure on one file is logged and that file is deleted, so the remaining
                    // files are still processed.
                    try
                    {
                        _syncFileManager.HandleSyncFile(new SyncFile(syncFile));

                    }
                    catch (Exception ex)
                    {
                        _log.Error(ex);
                        FileHelper.TryDelete(syncFile);
                    }
                }

                // These base-class fetches run only after all sync files have been handed to the
                // manager.
                FetchAccountingAdminData();
                FetchSpecialFees();
                FetchContentDatabase();

            }
            finally
            {
                DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
            }
        }

        private IEnumerable<DataFile> FetchDataFileList()
        {
            var token = ContextManager.CurrentContext.Token;
            // This overwrites MetaInfoXml on the shared context token with
            // <Compatability><CanProcessDocsConversionData>true</CanProcessDocsConversionData></Compatability>
            // before the package is requested.
            token.MetaInfoXml = new XElement("Compatability", new XElement("CanProcessDocsConversionData", true)).ToString();
            return QueryService.GetCachedResyncPackage(token);
        }

        /// <summary>
        /// Downloads the sync file.
        /// </summary>
        /// <param name="firmGuid">The firm GUID.</param>
        /// <param name="datafile">The datafile.</param>
        string DownloadSyncFile(Guid firmGuid, DataFile datafile)
        {
            var fileName = Path.GetFileName(datafile.Location);
            // Path.GetFileName returns null only for a null location, so this catches a data file
            // with no location.
            if (fileName == null)
            {
                var log = LogManager.GetLogger("ResyncRequestHandler");
                log.Error("URI in data file is null or empty.");
                // Unlike DownloadSyncFiles, which skips such entries, this throws and ends the
                // resync.
                throw new InvalidOperationException(string.Format("cannot download sync data file of {0} without knowing the location", datafile.DataType));
            }

            var location = Path.Combine(SyncFolder, fileName);
            FileService.DownloadFile(firmGuid, datafile.Location, location);
            return location;
        }

        /// <summary>
        /// Downloads the sync files.
        /// </summary>
        /// <param name="firmGuid">The firm GUID.</param>
        /// <param name="datafiles">The datafiles.</param>
        private IEnumerable<string> DownloadSyncFiles(Guid firmGuid, IEnumerable<DataFile> datafiles)
        {
            var fileList = new List<string>();
            foreach (var datafile in datafiles)
            {
                var fileName = Path.GetFileName(datafile.Location);
                if (fileName == null)
                {
                    var log = LogManager.GetLogger("ResyncRequestHandler");
                    log.Error("URI in data file is null or empty.");
                    // The entry is skipped and the loop continues with the next data file.
                    continue;
                }

                var location = Path.Combine(SyncFolder, fileName);
                FileService.DownloadFile(firmGuid, datafile.Location, location);
                // The archive is replaced by the paths of its extracted entries, so the returned
                // list contains no zip files.
                fileList.AddRange(UnzipFile(location));
            }

            return fileList;
        }

        /// <summary>
        /// Unzips the file.
        /// </summary>
        /// <param name="zipfile">The zipfile.</param>
        private IEnumerable<string> UnzipFile(string zipfile)
        {
            // The entries are listed before unzipping because the zip file is deleted right after
            // extraction.
            var entries = _compressionService.GetEntries(zipfile);

            _compressionService.Unzip(zipfile, SyncFolder, true);

            _log.Info("delete zip file " + zipfile);
            // A failed delete is only logged, so a leftover zip does not stop the resync.
            DeleteFile(zipfile);

            // Each entry name is joined to the sync folder; an entry "a.xml" becomes
            // SyncFolder\a.xml.
            var syncFiles = entries.Select(f => new { filename = f, syncfile = Path.Combine(SyncFolder, f) });

            return syncFiles.Select(a => a.syncfile);
        }

        /// <summary>
        /// Deletes the file.
        /// </summary>
        /// <param name="file">The file.</param>
        void DeleteFile(string file)
        {
            // Errors are swallowed and logged so that cleanup never fails the caller.
            try
            {
                File.Delete(file);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }
    }
}
