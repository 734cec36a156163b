/*
 * Collects timestamped log entries in memory and writes them to updater.log beside the entry
 * assembly only when Flush is called. One shared instance is created lazily on first access to
 * Log, so every caller appends to the same buffer. Info and Error return that instance so calls
 * can be chained before Flush.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;

namespace RenteFen.ClientUpdater
{
    // ReSharper disable once InconsistentNaming
    internal class FileLog
    {
        private readonly string _logFile;

        private readonly StringBuilder _buffer;

        private static readonly Lazy<FileLog> _fileLog = new Lazy<FileLog>(() => new FileLog());

        public static FileLog Log
        {
            get => _fileLog.Value;
        }

        private FileLog()
        {
            string startUpFolder = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);

            if (startUpFolder == null)
                throw new InvalidOperationException("start up folder is invalid");
            _logFile = Path.Combine(startUpFolder, "updater.log");
            _buffer = new StringBuilder();
        }

        public FileLog Error(Exception ex)
        {
            _buffer.AppendLine($"{DateTime.Now.ToString("u")} [ERROR]");
            _buffer.AppendLine(ex.ToString());
            return this;
        }
        
        public FileLog Info(string message)
        {
            _buffer.AppendLine($"{DateTime.Now.ToString("u")} [INFO]");
            _buffer.AppendLine(message);
            return this;
        }

        public void Flush()
        {
            try
            {
                // FileMode.Create truncates any existing file, so the file holds only what was
                // buffered since the previous Flush. If opening throws an IOException, the buffer
                // is left intact for a later Flush.
                using (FileStream file = File.Open(_logFile, FileMode.Create))
                {
                    var content = _buffer.ToString();
                    _buffer.Clear();
                    var buf = Encoding.UTF8.GetBytes(content);
                    file.Write(buf, 0, buf.Length);
                }
            }
            catch (IOException)
            {
            }
        }
    }
}
