/*
 * Performs a full resync asynchronously: it asks the query service to prepare a cached resync
 * package, polls every two seconds until the server stops reporting Processing, then downloads the
 * listed data files and hands them to the sync file manager. A DocsConversion file, if listed, is
 * downloaded and handled before any Resync files, which are downloaded, unzipped into the sync
 * folder and handled one by one. Accounting admin data, special fees and the content database are
 * fetched after the files. Start and finish domain events bracket the run, the finish event being
 * raised even when it throws.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;

using log4net;

using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;
using BrataNia.Contracts.ServiceContracts;

using ServiceStack;
using ServiceStack.Text;

namespace BrataNia.Client.Sync.Requests
{
  /// <summary>
  /// use  async approach to do resync job
  /// </summary>
  internal class ResyncRequestAsyncHandler : ResyncBaseRequestHandler
  {
    private readonly IResponseManager _responseManager;
    private readonly ICompressionService _compressionService;
    private readonly ISyncFileManager _syncFileManager;

    public ResyncRequestAsyncHandler()
      : this(null, null, null, null, null, null, null, null)
    { }

    public ResyncRequestAsyncHandler(IResponseManager responseManager,
      IQueryService queryService,
      ISyncFileService fileService,
      ICompressionService compressionService,
      ISyncFileManager syncFileManager,
      IAccountingDataRepository accountingDataRepository,
      ITimesheetRepository timesheetRepository,
      IContentDatabaseRepository contentDatabaseRepository) : base(queryService, fileService, accountingDataRepository, timesheetRepository, contentDatabaseRepository)
    {
      // The sync folder is created up front because downloads and unzipping write into it.
      var syncFolder = ContextManager.CurrentContext.Storage.SyncFolder;
      if (!Directory.Exists(syncFolder)) Directory.CreateDirectory(syncFolder);

      _responseManager = responseManager ?? new FileResponseManager();
      _compressionService = compressionService ?? new CompressionService();
      _syncFileManager = syncFileManager ?? SyncFileManager.GetInstance();
    }

    public override bool CanHandle(Request request)
    {
      // Selected purely by the FullUpdate action, whatever the request class.
      return request.Header.Action == RequestAction.FullUpdate;
    }

    private readonly ILog _log = LogManager.GetLogger("ResyncRequestHandler");

    protected override IResponseManager ResponseManager
    {
      get { return _responseManager; }
    }

    protected override ILog Log
    {
      get { return _log; }
    }

    protected override void HandleRequest(Request request)
    {
      try
      {
        DomainEvents.RaiseEvent(new StartFullUpdateEvent());
        var fullUpdateRequest = (ResyncRequest)request;
        var token = ContextManager.CurrentContext.Token;

        //populate meta infos for compatiblity consideration
        token.MetaInfoXml = new XElement("Compatability",
          new XElement("CanProcessDocsConversionData", true)).ToString();
        // A fresh Guid identifies this async request so every later poll asks for the same
        // response.
        var requestGuid = Guid.NewGuid();
        this.QueryService.NotifyWhenCachedResyncPackageReady(requestGuid, token);
        //wait until the async response is ready
        var asyncResponse = this.QueryService.GetResonseOfAsyncRequest(token, requestGuid);
        // The loop ends on the first status other than Processing, checked after each two-second
        // sleep.
        while (asyncResponse.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Processing)
        {
          Thread.Sleep(2000);
          asyncResponse = this.QueryService.GetResonseOfAsyncRequest(token, requestGuid);
        }

        // Only Successful proceeds; any other final status throws, and the finally block still
        // raises the finish event.
        if (asyncResponse.ProcessStatus == ResonseOfAsyncRequestProcessStatus.Successful)
        {
          this._log.Info("resync package is ready for downloading.");
          // JsonResult holds the list of data files, each with its data type and location.
          var datafiles =
            JsonSerializer.DeserializeFromString<List<DataFile>>(asyncResponse.JsonResult);
          ProcessDataFiles(datafiles, token.FirmId);
          // These fetches run only after all data files have been processed.
          FetchAccountingAdminData();
          FetchSpecialFees();
          FetchContentDatabase();
        }
        else
        {
          throw new Exception("Server encountered error while doing async full update.");
        }
      }
      finally
      {
        DomainEvents.RaiseEvent(new FinishedFullUpdateEvent());
      }
    }

    private void ProcessDataFiles(List<DataFile> datafiles, Guid firmId)
    {
      //process docsconversion.dll first
      var docsFile = datafiles.SingleOrDefault(df => df.DataType == SyncDataType.DocsConversion);
      // SingleOrDefault yields null when no DocsConversion entry is listed and throws when more
      // than one is.
      if (docsFile != null)
      {
        this._log.Info("docsConversion file received " + docsFile.Location);
        // Failures here are not caught, so a bad DocsConversion file aborts the resync before any
        // Resync file is touched.
        var path = DownloadSyncFile(firmId, docsFile);
        _syncFileManager.HandleSyncFile(new SyncFile(path).SetSyncType(SyncDataType.DocsConversion));
      }

      // All Resync files are downloaded and unzipped before any of them is handled.
      var syncFilesToProcess = this.DownloadSyncFiles(firmId, datafiles.Where(df=>df.DataType == SyncDataType.Resync));
      foreach (var syncfile in syncFilesToProcess)
      {
        try
        {
          // A failure on one file is logged, that file is deleted, and the loop moves on to the
          // next.
          _syncFileManager.HandleSyncFile(new SyncFile(syncfile));
        }
        catch (Exception e)
        {
          _log.Error(e);
          FileHelper.TryDelete(syncfile);
        }
      }
    }

    private IEnumerable<string> DownloadSyncFiles(Guid firmGuid, IEnumerable<DataFile> datafiles)
    {
      var filePaths = new List<string>();

      foreach (var datafile in datafiles)
      {
        // find out local temp path
        var syncfilename = Path.GetFileName(datafile.Location);
        // Path.GetFileName returns null only for a null location; such entries are logged and
        // skipped rather than stopping the batch.
        if (syncfilename == null)
        {
          log4net.LogManager.GetLogger("ResyncRequestHandler").Error("URI in data file is null or empty.");
          continue;
        }

        // The download keeps the server-side file name, e.g. a location ending in 'data.zip'
        // becomes 'data.zip' in the sync folder.
        var syncfile = Path.Combine(SyncFolder, syncfilename);

        // download file
        this.FileService.DownloadFile(firmGuid, datafile.Location, syncfile);

        // unzip files
        filePaths.AddRange(this.UnzipFile(syncfile));
      }

      return filePaths;
    }

    private IEnumerable<string> UnzipFile(string zipfile)
    {
      // Entries are listed before the zip is unzipped and deleted, since they cannot be read once
      // it is gone.
      var entries = _compressionService.GetEntries(zipfile);
      _compressionService.Unzip(zipfile, SyncFolder, true);
      _log.Info("delete zip file " + zipfile);
      this.DeleteFile(zipfile);

      // Each entry name, e.g. 'a.xml', maps to SyncFolder combined with it; the projection runs
      // when the caller enumerates it.
      return entries.Select(f => new {syncfile = Path.Combine(SyncFolder, f)}).Select(a => a.syncfile);
    }

    /// <summary>
    /// Deletion errors are logged and swallowed so a failed delete does not fail the resync.
    /// </summary>
    private void DeleteFile(string file)
    {
      try
      {
        File.Delete(file);
      }
      catch (Exception err)
      {
        this._log.Error(err);
      }
    }

    private string DownloadSyncFile(Guid firmGuid, DataFile datafile)
    {
      var syncfilename = Path.GetFileName(datafile.Location);
      // Unlike the batch download, a null location here throws, since the caller needs a path to
      // handle.
      if (syncfilename == null)
      {
        log4net.LogManager.GetLogger("ResyncRequestHandler").Error("URI in data file is null or empty.");
        throw new InvalidOperationException(string.Format("cannot download sync data file of {0} without knowing the location", datafile.DataType));
      }
      var syncfile = Path.Combine(SyncFolder, syncfilename);
      this.FileService.DownloadFile(firmGuid, datafile.Location, syncfile);

      return syncfile;
    }

    /// <summary>
    /// Read from the current context on every access, so it follows any context change between
    /// calls.
    /// </summary>
    private static string SyncFolder
    {
      get { return BrataNia.Client.Sync.Configuration.ContextManager.CurrentContext.Storage.SyncFolder; }
    }
  }
}
