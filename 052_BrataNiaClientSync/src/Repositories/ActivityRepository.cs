/*
 * Activity records wait as .json files in a "Send" folder under the time-tracking folder, and this
 * repository hands them out in batches, deletes the ones that were sent and moves failed ones to a
 * "Poison" subfolder. GetFromChangeQueue returns up to 1000 of the oldest files, but it holds back
 * while the last successful removal is more recent than the scan interval, unless at least 1000
 * files are waiting. RemoveFromChangeQueue records that success time, which is the only state
 * shared between calls. Because the time starts at DateTime.MinValue, the first fetch by a new
 * instance is never held back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
using log4net;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Repositories
{
    public class ActivityRepository : IActivityRepository, IRepository
    {
        private readonly ILog _log;
        private readonly double _activityScanIntervalInSeconds;
        private DateTime _lastSuccessDateTime = DateTime.MinValue;

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivityRepository"/> class.
        /// </summary>
        public ActivityRepository()
        {
            _log = LogManager.GetLogger("ActivityRepository");
            var syncLapActivityScanIntervalSetting = System.Configuration.ConfigurationManager.AppSettings["ActivityScanIntervalInSeconds"];
            _activityScanIntervalInSeconds = syncLapActivityScanIntervalSetting == null ? TimeSpan.FromMinutes(1).TotalSeconds : Convert.ToDouble(syncLapActivityScanIntervalSetting);
        }

        /// <summary>
        /// Gets from change queue.
        /// </summary>
        public List<string> GetFromChangeQueue()
        {
            try
            {
                var di = new DirectoryInfo(SendFolder());

                // A missing folder, a held-back fetch and a caught error all return null, so
                // callers cannot tell these cases apart from the result.
                if (!di.Exists) return null;

                var changes = di.GetFiles("*.json");

                // Return nothing if the last success was less than the scan interval ago and fewer than 1000 activities are queued
                if ((DateTime.Now - _lastSuccessDateTime).TotalSeconds < _activityScanIntervalInSeconds && changes.Length < 1000) return null;
                
                // Files are taken oldest first by creation time; with 1500 queued, only the 1000
                // oldest are returned. The Select is deferred, so the debug lines are written when
                // ToList runs below.
                var toReturn = changes.OrderBy(f => f.CreationTime)
                        .Take(1000)
                        .Select(file =>
                                    {
                                        _log.Debug("Found new activity " + file.Name);
                                        return file.FullName;
                                    });

                return toReturn.ToList();

            }
            catch (Exception ex)
            {
                _log.Error(ex);
                return null;
            }

        }

        /// <summary>
        /// Removes from change queue.
        /// </summary>
        /// <param name="activities">The activities.</param>
        public void RemoveFromChangeQueue(List<String> activities)
        {
            // The success time is stamped before any delete runs, so it is set even when deletes
            // fail and the next fetch waits a full interval from now.
            _lastSuccessDateTime = DateTime.Now;
            foreach (var activity in activities)
            {
                var file = new FileInfo(activity);
                // The read-only flag is cleared first because a read-only file cannot be deleted
                // on Windows file systems.
                if (file.IsReadOnly)
                {
                    file.IsReadOnly = false;
                }
                _log.Debug("Delete activity from send folder " + activity);
                FileHelper.TryDelete(activity);
            }

            

        }

        /// <summary>
        /// Moves to poison queue.
        /// </summary>
        /// <param name="activities">The activities.</param>
        public void MoveToPoisonQueue(List<string> activities)
        {
            foreach (var activity in activities)
            {
                try
                {
                    var fileName = Path.GetFileName(activity);
                    // This exception is caught just below, like every other failure in the loop,
                    // so one bad path is logged and the remaining activities are still moved.
                    if (string.IsNullOrWhiteSpace(fileName)) throw new Exception("Cannot figure out activity's local file name");

                    var poisonFolder = GetPoisonFolderName();
                    if (!Directory.Exists(poisonFolder)) Directory.CreateDirectory(poisonFolder);

                    var poisonFileName = Path.Combine(poisonFolder, fileName);
                    // File.Move does not overwrite, so an older poison file with the same name is
                    // removed first and the newest copy is kept.
                    if (File.Exists(poisonFileName)) File.Delete(poisonFileName);
                    File.Move(activity, poisonFileName);
                }
                catch (Exception ex)
                {
                    _log.Error(ex);
                }
            }
        }


        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public IRepository New()
        {
            // The new instance reads the interval setting again and starts with its own success
            // time at MinValue.
            return new ActivityRepository();
        }

        /// <summary>
        /// Gets the send folder.
        /// </summary>
        private static string SendFolder()
        {
            // The path is resolved from the current context on every call, so a context change
            // takes effect on the next queue operation.
            return Path.Combine(ContextManager.CurrentContext.Storage.TimeTrackingFolder, "Send");
        }

        /// <summary>
        /// Gets the poison folder name.
        /// </summary>
        private static string GetPoisonFolderName()
        {
            return Path.Combine(SendFolder(), "Poison");
        }


    }
}
