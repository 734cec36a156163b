/*
 * Keeps each message as one text file with a .json extension, named after its message id, in a
 * single folder, written and read with ServiceStack's TypeSerializer. Fetch, Delete and Save all
 * derive the same file name from the id, so saving a message whose id is already stored replaces
 * the earlier one.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common.Utils;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// Stores messages on the file system
    /// </summary>
    class FileSystemMessageStore : IMessageStore
    {
        readonly string _folder;

        public FileSystemMessageStore(string folder)
        {
            // A null folder falls back to the current context's message folder, read once here and
            // fixed for the store's lifetime.
            _folder = folder ?? ContextManager.CurrentContext.Storage.MessageFolder;
        }

        public Message Fetch(int messageId)
        {
            var filename = Path.Combine(_folder, "{0}.json".FormatWith(messageId));
            // Returns null rather than throwing when no file exists for the id.
            return File.Exists(filename) ? Load(filename) : null;
        }

        public IEnumerable<Message> FetchAll()
        {
            // The file list is taken now, but each file is only loaded as the result is
            // enumerated, so a file removed in between makes enumeration throw.
            return Directory.GetFiles(_folder, "*.json").Select(f => Load(f));
        }

        private static Message Load(string filename)
        {
            var serializer = new ServiceStack.Text.TypeSerializer<Message>();
            using (StreamReader reader = new StreamReader(File.OpenRead(filename)))
            {
                return serializer.DeserializeFromReader(reader);
            }
        }

        public void Delete(Message message)
        {
            var filename = Path.Combine(_folder, "{0}.json".FormatWith(message.MessageId));
            if (File.Exists(filename))
                FileHelper.TryDelete(filename);
        }

        public void Save(Message message)
        {
            var serializer = new ServiceStack.Text.TypeSerializer<Message>();
            string filename = Path.Combine(_folder, "{0}.json".FormatWith(message.MessageId));

            // FileMode.Create truncates any existing file for the same id before writing.
            using (StreamWriter writer = new StreamWriter(File.Open(filename, FileMode.Create)))
            {
                serializer.SerializeToWriter(message, writer);
            }
        }

        public int Count()
        {
            // Counts matching files only; it does not check that they can be loaded.
            return Directory.GetFiles(_folder, "*.json").Length;
        }
    }
}
