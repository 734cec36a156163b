/*
 * After a first run five minutes in and then hourly, moves files from nine per-type poison folders
 * back to their parent send folders so they are uploaded again. PoisonFolder decides which files
 * are still under their retry cap; this class only moves them. A static lock makes a tick that
 * overlaps a running scan, from any instance, return at once instead of waiting. Folder paths are
 * rebuilt from the current context on every tick.
 */
namespace BrataNia.Client.Sync.Helper
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Threading;
    using log4net;
    using BrataNia.Client.Sync.Configuration;

    /// <summary>
    /// Checks poison folders periodically to see if files can be used again
    /// </summary>
    internal class PoisonFolderManager : IDisposable
    {
        private readonly Timer _timer;
        private bool _disposed;
        private static readonly object syncRoot = new object();
        private readonly ILog _log;

        public PoisonFolderManager()
        {
            // First callback after 5 minutes, then every hour until disposed.
            _timer = new Timer(CheckPoisonFolder, null, TimeSpan.FromMinutes(5), TimeSpan.FromHours(1));
            _log = LogManager.GetLogger("PoisonFolderManager");
        }

        private static IEnumerable<PoisonFolder> GetFolders()
        {
            // Each path is a storage folder plus Send\Poison, so its parent is the Send folder
            // that files are moved back into.
            var folders = new List<PoisonFolder>
                           {
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.CardFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.MatterFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.DocumentFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.PersonFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.CustomPrecedentFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.ContainerFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.ImageAndDocumentsDirectory, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.TaskFolder, "Send\\Poison")),
                               new PoisonFolder(Path.Combine(ContextManager.CurrentContext.Storage.TimeTrackingFolder, "Send\\Poison"))
                           };
            return folders;
        }

        private void CheckPoisonFolder(object state)
        {
            // TryEnter does not wait: an overlapping tick skips its scan rather than queuing
            // behind the running one.
            if (!Monitor.TryEnter(syncRoot))
            {
                return;
            }
            try
            {
                // An exception from building the folder list or from a scan ends the remaining
                // folders for this tick; the outer catch logs it.
                foreach (var folder in GetFolders())
                {
                    _log.Info("scan poison folder " + folder.Folder);
                    foreach (var unUploadedFile in folder.GetResendFiles())
                    {
                        string fullFile = Path.Combine(folder.Folder, unUploadedFile.FileName);
                        // Track entries can name files no longer in the poison folder, such as
                        // ones already back in the send folder, so only existing files are moved.
                        if (File.Exists(fullFile))
                        {
                            string newFullFile = Path.Combine(Directory.GetParent(folder.Folder).FullName, unUploadedFile.FileName);
                            _log.Info(string.Format("moving {0} back to send folder ", fullFile));
                            // File.Move throws if the target already exists. The error is logged
                            // and the scan goes on with the next file.
                            try
                            {
                                File.Move(fullFile, newFullFile);
                            }
                            catch (Exception ex)
                            {
                                _log.Error(ex);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
            finally
            {
                Monitor.Exit(syncRoot);
            }
        }

        /// <summary>
        /// Repeated calls are ignored; Timer.Dispose without a wait handle returns at once, so a
        /// callback already running may still finish.
        /// </summary>
        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }
            _disposed = true;
            _timer.Dispose();
        }
    }
}
