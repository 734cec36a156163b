// A stand-in for the sync server's storage: the records, queued sync messages and files of one firm, kept
// in memory and written through to a data folder so a restarted server still has them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace BrataNia.SyncServer
{
    public class StoredMessage
    {
        public Guid MessageId { get; set; }
        public int MessageType { get; set; }
        public Guid FirmId { get; set; }
        public Guid InstanceId { get; set; }
        public Guid? RecordId { get; set; }
        public string MessageXml { get; set; }
        public string MessageFile { get; set; }
        public string Description { get; set; }
        public DateTime CreateDate { get; set; }
        public List<Guid> ForInstances { get; set; } = new List<Guid>();
        public bool Acked { get; set; }
    }

    public class Store
    {
        private readonly object _lock = new object();
        private readonly string _root;
        private readonly string _recordsFolder;
        private readonly string _filesFolder;
        private readonly string _messagesFile;
        private List<StoredMessage> _messages;

        public Store(string root)
        {
            _root = root;
            _recordsFolder = Path.Combine(root, "records");
            _filesFolder = Path.Combine(root, "files");
            _messagesFile = Path.Combine(root, "messages.json");
            Directory.CreateDirectory(_recordsFolder);
            Directory.CreateDirectory(_filesFolder);
            _messages = File.Exists(_messagesFile)
                ? JsonConvert.DeserializeObject<List<StoredMessage>>(File.ReadAllText(_messagesFile))
                : new List<StoredMessage>();
        }

        public string FilesFolder => _filesFolder;

        private string RecordPath(string type, string key)
        {
            foreach (var c in Path.GetInvalidFileNameChars())
            {
                key = key.Replace(c, '_');
            }
            return Path.Combine(_recordsFolder, type, key + ".txt");
        }

        /// <summary>
        /// Keeps a record (XML or JSON text) under its type and key, replacing what was kept before.
        /// </summary>
        public void PutRecord(string type, string key, string content)
        {
            lock (_lock)
            {
                var path = RecordPath(type, key);
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, content);
            }
        }

        public string GetRecord(string type, string key)
        {
            lock (_lock)
            {
                var path = RecordPath(type, key);
                return File.Exists(path) ? File.ReadAllText(path) : null;
            }
        }

        public IList<string> GetRecords(string type)
        {
            lock (_lock)
            {
                var folder = Path.Combine(_recordsFolder, type);
                return Directory.Exists(folder)
                    ? Directory.GetFiles(folder, "*.txt").OrderBy(f => f).Select(File.ReadAllText).ToList()
                    : new List<string>();
            }
        }

        public bool DeleteRecord(string type, string key)
        {
            lock (_lock)
            {
                var path = RecordPath(type, key);
                if (!File.Exists(path)) return false;
                File.Delete(path);
                return true;
            }
        }

        public StoredMessage AddMessage(StoredMessage message)
        {
            lock (_lock)
            {
                if (message.MessageId == Guid.Empty) message.MessageId = Guid.NewGuid();
                message.CreateDate = DateTime.UtcNow;
                _messages.Add(message);
                SaveMessages();
                return message;
            }
        }

        /// <summary>
        /// The oldest messages the instance has not acknowledged: those of its firm meant for every
        /// instance or for it, not those it sent itself.
        /// </summary>
        public IList<StoredMessage> PendingMessages(Guid instanceId, int count)
        {
            lock (_lock)
            {
                return _messages
                    .Where(m => !m.Acked && m.InstanceId != instanceId
                                && (m.ForInstances.Count == 0 || m.ForInstances.Contains(instanceId)))
                    .OrderBy(m => m.CreateDate)
                    .Take(count)
                    .ToList();
            }
        }

        public bool Ack(Guid messageId)
        {
            lock (_lock)
            {
                var message = _messages.FirstOrDefault(m => m.MessageId == messageId);
                if (message == null) return false;
                message.Acked = true;
                SaveMessages();
                return true;
            }
        }

        private void SaveMessages()
        {
            File.WriteAllText(_messagesFile, JsonConvert.SerializeObject(_messages, Formatting.Indented));
        }

        /// <summary>
        /// A file the client may download, by its server-side name; names cannot leave the files folder.
        /// </summary>
        public string FilePath(string name)
        {
            var full = Path.GetFullPath(Path.Combine(_filesFolder, name.Replace('\\', '/').TrimStart('/')));
            if (!full.StartsWith(Path.GetFullPath(_filesFolder) + Path.DirectorySeparatorChar))
            {
                throw new InvalidOperationException("file outside the files folder: " + name);
            }
            return full;
        }
    }
}
