/*
 * Ensures a local LEAP content database exists, downloading a zipped copy when none is present.
 * EnsureLeapDatabase checks the database folder and asks the sync file service for the archive
 * URL. It passes that URL to DownloadContentDatabase, which downloads into the temporary folder,
 * unzips there and moves the extracted LEAP.db into the database folder under a tick-stamped name.
 * Both methods resolve storage paths through one context, either the injected one or the current
 * one from ContextManager.
 */
using Retry = RenteFen.Client.Common.Utils.Retry;
using System;
using System.IO;
using System.Linq;
using System.Net;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Errors;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Client.Sync.Services;
using BrataNia.Common;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Repositories
{
    internal class ContentDatabaseRepository : IContentDatabaseRepository
    {
        private readonly ICompressionService _compressionService;
        private readonly ISyncFileService _fileService;
        private readonly IContext _context;
        private readonly ILog _log;

        public ContentDatabaseRepository()
            : this(null, null, null) { }

        public ContentDatabaseRepository(ICompressionService compressionService, ISyncFileService fileService, IContext context)
        {
            // Null arguments fall back to default services; the file service receives the same
            // possibly-null context.
            _compressionService = compressionService ?? new CompressionService();
            _fileService = fileService ?? new SyncFileService(context);
            _context = context;
            _log = LogManager.GetLogger("ContentDatabaseRepository");
        }

        /// <summary>
        /// Resolved on each access, so without an injected context it follows whatever
        /// ContextManager.CurrentContext is at that moment.
        /// </summary>
        private IContext Context => _context ?? ContextManager.CurrentContext;

        public void EnsureLeapDatabase()
        {
            try
            {
                if (File.Exists(Path.Combine(Context.Storage.DatabaseFolder, "LEAP.db")))
                {
                    return;
                }

                var url = _fileService.GetContentDatabaseUrl("leap.zip");
                DownloadContentDatabase(url);
            }
            catch (Exception e)
            {
                // Any failure, including one from the download, is only logged, so callers get no
                // exception and no result to check.
                _log.Error(e);
            }
        }

        public void DownloadContentDatabase(string url)
        {
            // Captured once so every path in this download, including those used inside the
            // retried block, comes from the same context.
            var ctx = Context;
            
            if (ctx.FirmId == null) throw new InvalidOperationException("context firm id is null");
            
            // The last URL segment becomes the local archive name; for example a URL ending in
            // /leap.zip gives leap.zip in the temp folder.
            var fileName = new Uri(url).Segments.Last();
            
            if (fileName == null) throw new InvalidOperationException("Fail to find file name from url " + url);

            if (!Directory.Exists(ctx.Storage.DatabaseTempFolder))
            {
                Directory.CreateDirectory(ctx.Storage.DatabaseTempFolder);
            }
            var localFile = Path.Combine(ctx.Storage.DatabaseTempFolder, fileName);

            Directory.CreateDirectory(ctx.Storage.DatabaseFolder);

            using (var webClient = new WebClient())
            {
                webClient.DownloadFile(url, localFile);
            }

            // The unzip-and-move step is passed to a Retry built with 10 and a 30-second span,
            // with UnzipException as the type argument; a failed unzip reports itself by throwing
            // that type.
            new Retry(10, TimeSpan.FromSeconds(30)).Do<UnzipException>(() =>
            {
                var databaseFile = "LEAP.db";
                if (!_compressionService.Unzip(localFile, ctx.Storage.DatabaseTempFolder, true))
                {
                    throw new UnzipException($"Fail to unzip {localFile} to {ctx.Storage.DatabaseTempFolder}");
                }

                var tempDbFilePath = Path.Combine(ctx.Storage.DatabaseTempFolder, databaseFile);
                // The tick count gives each moved copy a distinct name, so an earlier LEAP_*.db
                // file is not overwritten.
                var destDatabasePath = Path.Combine(ctx.Storage.DatabaseFolder, $"LEAP_{DateTime.Now.Ticks}.db");
                
                //move instead of copy to minimize delay
                FileInfo tempFile = new FileInfo(tempDbFilePath);
                tempFile.MoveTo(destDatabasePath);
            });
            
            // The archive is deleted only after the retried step returns; an exception from the
            // download or from that step leaves it in the temp folder.
            FileHelper.TryDelete(localFile);            
        }
    }
}
