/*
 * Stores a single integer count in a text file under a shared data folder, so the count outlives
 * the process and other processes can read it. GetCount and SetCount take one static lock shared
 * by all instances, which orders calls within this process. Between processes, the file sharing
 * modes decide: while SetCount writes, other processes can only open the file for reading.
 */
using System;
using System.IO;
using log4net;
using BrataNia.Client.Sync.Configuration;

namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// This implementation via file-based shared pool in the user account
    /// </summary>
    public class FileBasedSyncMessageCount : ISyncMessageCount
    {
        private static readonly object _itemLock = new object();


        private readonly string _fileName = "SyncMessageCount.txt";
        private readonly ILog _log = LogManager.GetLogger("FileBasedSyncMessageCount");
        private readonly string _countFolder;

        /// <summary>
        /// Environment variables in the folder are expanded on every access, so a folder such as
        /// %APPDATA%\Shared resolves to the current user's path.
        /// </summary>
        private string FileLocation => 
            Path.Combine(Environment.ExpandEnvironmentVariables(_countFolder), this._fileName);

        public FileBasedSyncMessageCount() : this(null)
        {
            
        }

        public FileBasedSyncMessageCount(string countFolder)
        {
            // A null folder falls back to the current context's shared data root.
            _countFolder = countFolder ?? ContextManager.CurrentContext.Storage.SharedDataRoot;
        }
        
        public int GetCount()
        {
            lock (_itemLock)
            {
                // No count written yet reads as 0.
                if (!File.Exists(FileLocation))
                {
                    return 0;
                }

                // A locked file throws here, outside the try, so only parse failures and a
                // missing file return 0.
                using (StreamReader sr = new StreamReader(FileLocation))
                {
                    try
                    {
                        // int.Parse accepts surrounding whitespace, so the text SetCount writes
                        // for 5, which is 5 plus a line break, reads back as 5. Empty or
                        // non-numeric text is logged and yields 0.
                        return int.Parse(sr.ReadToEnd());
                    }
                    catch (Exception ex)
                    {
                        _log.Error(ex);
                    }
                }

            }
            return 0;
        }

        public void SetCount(int count)
        {
            lock (_itemLock)
            {
                // FileMode.Create truncates the file, so writing 7 over an older 1234 leaves no
                // trailing digits. Opening happens outside the try, so a failure to open reaches
                // the caller; only write errors are logged.
                FileStream file = File.Open(this.FileLocation, FileMode.Create, FileAccess.Write, FileShare.Read);
                using (file)
                {
                    try
                    {
                        StreamWriter sw = new StreamWriter(file);

                        sw.WriteLine(count.ToString());
                        sw.Close();
                    }
                    catch (System.IO.IOException ex)
                    {
                        _log.Error(ex);
                    }
                }
            }
        }
    }
}
