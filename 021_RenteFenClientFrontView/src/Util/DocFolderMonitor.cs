/*
 * Keeps the signed-in user's documents folder under a size cap. A singleton timer fires 60 seconds
 * after first use and then daily. Each run loads the last login session, sums the sizes of the
 * files directly inside the documents folder and reads the cap, in gigabytes, from the firm XML
 * settings. When the total reaches the cap, it deletes the least recently accessed files until the
 * excess is gone. Failures are logged and end the run; the next tick tries again.
 */
using NLog;
using RenteFen.Client.Common.Errors;
using RenteFen.Client.Common.Models;
using RenteFen.Client.FrontView.DocumentStatistics.Configuration;
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;

namespace RenteFen.Client.FrontView.Util
{
    class DocFolderMonitor
    {
        private readonly ILogger _logger;
        private readonly Config _config;
        private readonly Timer _timer;

        private DocFolderMonitor() 
        {
            _logger = LogManager.GetCurrentClassLogger();
            _config = new Config();
            _timer = new Timer(CheckDocumentFolder, null, TimeSpan.FromSeconds(60), TimeSpan.FromHours(24));
        }

        private static readonly Lazy<DocFolderMonitor> _instance 
            = new Lazy<DocFolderMonitor>(Initialize);

        public static DocFolderMonitor GetInstance()
        {
            return _instance.Value;
        }

        private static DocFolderMonitor Initialize()
        {
            return new DocFolderMonitor();
        }

        private void CheckDocumentFolder( object state )
        {
            try
            {
                var cts = new CancellationTokenSource();
                // Blocks the timer thread until the async lookup finishes. The token source is
                // never cancelled, so it sets no time limit.
                var session = _config.GetLastLoginAsync(cts.Token).GetAwaiter().GetResult();
                if ( session == null )
                {
                    _logger.Warn("Session object is null, will not proceed");
                    return;
                }

                var documentPath = Path.Combine(session.UserDataPath, @"LEAP Documents and Images\LEAP Documents");
                var directory = new DirectoryInfo( documentPath );
                var maxAllowedSize = GetMaxAllowedFolderSizeBytes(session);
                // GetFiles without a search option lists only top-level files, so subfolders
                // neither count toward the size nor get deleted.
                var currentSize = directory.GetFiles().Sum(f => f.Length);

                // A total exactly equal to the cap still goes on to cleanup. The excess is then 0,
                // and DeleteFiles returns before deleting anything.
                if ( currentSize < maxAllowedSize )
                {
                    return;
                }

                _logger.Debug($"The folder {documentPath} has size {currentSize} bytes which exceeds the configured max folder size of {maxAllowedSize} bytes. " + 
                              $"Proceeding with deletion of older documents...");
                DeleteFiles(directory, currentSize - maxAllowedSize);
            }
            catch ( UserDataNotFoundException err )
            {
                _logger.Warn("Recent login info not found, will not proceed", err);
            }
            catch( Exception err )
            {
                _logger.Error(err);
            }
        }

        private long GetMaxAllowedFolderSizeBytes( LogOnSessionWithAuthInfo session )
        {
            var path = Path.Combine(session.UserDataPath, @"Data\Admin\Firm.xml");
            var element = XElement.Load(path).Element("MaxFolderSize");
            // A missing element, non-numeric text, or a value of zero or below yields
            // long.MaxValue, which in effect disables cleanup.
            if ( element != null
                && long.TryParse(element.Value, out long maxSizeInGB) 
                && maxSizeInGB > 0 )
            {
                // A value of 2 gives 2 × 1024³ = 2147483648 bytes. A folder holding 2684354560
                // bytes then has 536870912 bytes to free.
                return maxSizeInGB * 1024 * 1024 * 1024;
            }
            return long.MaxValue;
        }

        private void DeleteFiles( DirectoryInfo directory, long bytesToDelete )
        {
            // Least recently accessed files go first, so recently opened documents are kept
            // longest.
            var files = directory.GetFiles()
                   .OrderBy(f => f.LastAccessTime);

            foreach (var file in files)
            {
                // Checked before each file, so the loop stops as soon as the freed bytes cover the
                // excess. The last deleted file may overshoot it.
                if ( bytesToDelete <= 0 )
                {
                    return;
                }
                try
                {
                    // consider that the file might be loaded in preview, won't be able to delete
                    // while the file handler is still in use.
                    File.Delete(file.FullName);
                    bytesToDelete -= file.Length;
                    _logger.Debug("The following document was deleted: " + file.FullName);
                }
                catch( IOException err )
                {
                    // A file that cannot be deleted is skipped without reducing the remaining
                    // count, so later files make up for it.
                    _logger.Error("Error deleting document: " + file.FullName, err);
                }
            }
        }
    }
}
