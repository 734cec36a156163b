/*
 * Tracks a sync count read from a text file and builds a tooltip message from it.
 * RunSyncCountWatcher must be called first: it finds the folder to watch from a registry value and
 * subscribes OnChange to changes of that file. Each change re-reads and parses the file under a
 * lock. Whenever the count or IsOnline actually changes, MessageChanged is raised with a null
 * sender, so listeners can re-read Message.
 */
using System;
using System.IO;
using Microsoft.Win32;
using NLog;
using RenteFen.Client.FrontView.DocumentUpload.Properties;

namespace RenteFen.Client.FrontView.DocumentUpload.Helper
{
    public static class SyncCountWatcher
    {
        /// <summary>
        /// The empty delegate lets the event be raised without a null check when nobody has
        /// subscribed.
        /// </summary>
        public static event EventHandler MessageChanged = delegate { };

        private static int _messageCount = 0;
        private static bool _isOnline = true;
        private const string FileName = "SyncMessageCount.txt";
        private static readonly object _itemLock = new object();
        private static ILogger _logger = LogManager.GetLogger("SyncCountWatcher");

        public static bool IsOnline
        {
            get { return _isOnline; }

            set
            {
                // Assigning the same value again is ignored, so MessageChanged fires only on a
                // real transition.
                if (_isOnline == value)
                {
                    return;
                }

                _isOnline = value;
                _logger.Debug($"IsOnline has changed {_isOnline}");
                MessageChanged(null, EventArgs.Empty);
            }
        }

        private static int MessageCount
        {
            get { return _messageCount; }
            set
            {
                if (_messageCount == value)
                {
                    return;
                }

                _messageCount = value;
                _logger.Debug($"MessageCount has changed {_messageCount}");
                MessageChanged(null, EventArgs.Empty);
            }
        }

        public static string Message
        {
            get
            {
                if (!IsOnline)
                {
                    return null;
                }

                // Counts below 10 give no message. For example, a count of 12 gives the
                // syncMessageLeft resource text, a space, then 12.
                if (MessageCount >= 10)
                {
                    return $"{Resources.syncMessageLeft} {MessageCount}";
                }

                return null;
            }
        }

        private const string LeapSubKey = @"SOFTWARE\Leap Legal Software\";
        private const string ElvoBexData = "ElvoBexData";

        public static void RunSyncCountWatcher()
        {
            // A missing key throws, because no folder to watch can be derived without it.
            var registryKey = Registry.LocalMachine.OpenSubKey(LeapSubKey);
            if (registryKey == null)
            {
                throw new ApplicationException($"failed to open registry key {LeapSubKey}");
            }

            // The stored value may contain %NAME% environment variable references, which are
            // expanded into a concrete directory path.
            var currentPath = Environment.ExpandEnvironmentVariables((string)registryKey.GetValue(ElvoBexData));

            _logger.Debug("Now watching: " + currentPath + ", " + FileName);

            // Only files matching this one name in that directory are watched, and
            // EnableRaisingEvents starts delivering events at once.
            var fsw = new FileSystemWatcher()
            {
                Path = currentPath,
                Filter = FileName,
                EnableRaisingEvents = true
            };

            fsw.Changed += OnChange;
        }

        private static void OnChange(object source, FileSystemEventArgs e)
        {
            // Change events arrive on pool threads and can come several per write, so the lock
            // keeps reads and count updates from overlapping.
            lock (_itemLock)
            {
                try
                {
                    // FileShare.ReadWrite lets the file open while another process still holds it
                    // open for writing.
                    using (var stream = File.Open(e.FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        using (var sr = new StreamReader(stream))
                        {
                            try
                            {
                                // The whole file content must parse as an integer; on failure the
                                // error is logged and the previous count stays.
                                MessageCount = int.Parse(sr.ReadToEnd());
                            }
                            catch (Exception exception)
                            {
                                _logger.Error(exception);
                            }
                        }
                    }
                }
                catch (IOException exception)
                {
                    // If the file is locked or removed, the IOException is only logged as a
                    // warning, and the next change event reads it again.
                    _logger.Warn(exception);
                }
            }
        }
    }
}
