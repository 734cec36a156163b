/*
 * Implements a file-backed message queue. Put writes each message as DataContract XML to a .mf
 * file whose name MessageFileIdManager derives from the clock ticks. Get returns the first file in
 * sequence order without removing it; the caller then either deletes it with Remove or moves it
 * into a DeadMessages subfolder with MoveToDeadMessageQueue. Put, Get and the dead-letter move
 * share one static lock, so they are serialized across every instance in the process.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;

namespace BrataNia.Client.Sync.Messaging
{
    public class PersistentSyncMessageQueue : ISyncMessageQueue
    {
        private readonly string _msgFolder;
        private readonly IMessageFileIdManager _fidManager;
        private const string MessageFileExtension = ".mf";
        private readonly IMessageSerializer _serializer;
        /// <summary>
        /// Static and exposed through SyncRoot for callers; the queue's own methods lock on
        /// _queueLock instead.
        /// </summary>
        private static readonly object _syncRoot = new object();

        public PersistentSyncMessageQueue() : this(null, null) { }

        readonly ILog _log = log4net.LogManager.GetLogger("PersistentSyncMessageQueue");
        private static readonly object _queueLock = new object();

        public PersistentSyncMessageQueue(string msgFolder, IMessageSerializer serializer)
        {
            _msgFolder = msgFolder;
            // The id manager receives the same folder value, including null, so both fall back to
            // the same context folder.
            _fidManager = new MessageFileIdManager(msgFolder);
            _serializer = serializer ?? new MessageDataContractSerializer();
        }

        public object SyncRoot
        {
            get { return _syncRoot; }
        }

        private string MessageFolder
        {
            get
            {
                // Resolved on each access, so with a null folder the queue follows whichever
                // context is current at that moment.
                return _msgFolder ?? ContextManager.CurrentContext.Storage.MessageFolder;
            }
        }

        public MessageWithSequenceTag Put(Leap.SyncMessage.Common.Models.Read.Message message)
        {
            lock (_queueLock)
            {
                // Only Put creates the folder; Get and Clear throw DirectoryNotFoundException
                // until it exists.
                if (!Directory.Exists(MessageFolder))
                    Directory.CreateDirectory(MessageFolder);

                if (message == null)
                    throw new ArgumentNullException();

                // Next and the file creation run under the same lock, so no other Put can claim
                // the same name in between.
                var fid = _fidManager.Next();
                using (FileStream file = File.Open(fid + MessageFileExtension, FileMode.Create, FileAccess.Write, FileShare.ReadWrite))
                {
                    try
                    {
                        var serializer = new DataContractSerializer(typeof(Leap.SyncMessage.Common.Models.Read.Message));
                        serializer.WriteObject(file, message);
                    }
                    catch (IOException e)
                    {
                        // On an IO failure, the partial file is closed and deleted before
                        // rethrowing, so no half-written message is left for Get.
                        _log.Error(e);
                        file.Dispose();
                        FileHelper.TryDelete(fid + MessageFileExtension);
                        throw;
                    }
                }
                _log.Info("putting message onto queue : " + fid + MessageFileExtension);
                // The tag is the file id's sequence, which Remove and MoveToDeadMessageQueue turn
                // back into the file name.
                return new MessageWithSequenceTag { Message = message, SequenceTag = fid.Seq };
            }
        }

        public MessageWithSequenceTag Get()
        {
            lock (_queueLock)
            {
                // Files are ordered by the invariant-culture string of each sequence, using
                // SequentialFileIdComparer, and only the first is used. An empty folder yields
                // null.
                var fileId = new DirectoryInfo(MessageFolder).GetFiles("*{0}".FormatWith(MessageFileExtension))
                    .Select(file => new SequentialFileId(file.FullName))
                    .ToList()
                    .OrderBy(m => m.Seq.ToString(System.Globalization.CultureInfo.InvariantCulture), new SequentialFileIdComparer())
                    .FirstOrDefault();


                if (fileId == null)
                    return null;

                var storedMsgFileName = Path.Combine(MessageFolder, "{0}{1}".FormatWith(fileId.Seq, MessageFileExtension));
                try
                {
                    // The serializer returns null after repeated IO failures instead of throwing,
                    // so the result can hold a null Message alongside a valid tag.
                    var msg = _serializer.Deserialize(storedMsgFileName);
                    return new MessageWithSequenceTag { Message = msg, SequenceTag = fileId.Seq };
                }
                catch (Exception e)
                {
                    // Any other read error deletes the file and returns null, so that message is
                    // dropped rather than retried.
                    FileHelper.TryDelete(storedMsgFileName);
                    _log.Error(e);
                }

                return null;
            }
        }

        public void Remove(MessageWithSequenceTag message)
        {
            // Runs without the queue lock; the file to delete is found purely from the tag.
            _log.Info("remove message from queue: " + message.SequenceTag + MessageFileExtension);
            var file = Path.Combine(MessageFolder, message.SequenceTag + MessageFileExtension);
            FileHelper.TryDelete(file);
        }

        public void MoveToDeadMessageQueue(MessageWithSequenceTag message)
        {
            lock (_queueLock)
            {
                var deadMessageFolder = Path.Combine(MessageFolder, "DeadMessages");
                if (!Directory.Exists(deadMessageFolder))
                    Directory.CreateDirectory(deadMessageFolder);

                var fileToMove = Path.Combine(MessageFolder, message.SequenceTag + MessageFileExtension);
                var filePath = Path.Combine(deadMessageFolder, message.SequenceTag + MessageFileExtension);
                try
                {
                    // If the move fails, for example because DeadMessages already holds a file of
                    // that name, the error is only logged. The file stays in the queue folder,
                    // where Get returns it again.
                    File.Move(fileToMove, filePath);
                }
                catch (Exception e)
                {
                    _log.Error(e);
                }
            }
        }

        public int Clear()
        {
            // Deletes every file directly in the folder, whatever its extension, but leaves the
            // DeadMessages subfolder alone. The count returned is of files found, not a
            // confirmation that each was deleted.
            var files = Directory.GetFiles(MessageFolder);
            foreach (var file in files)
                FileHelper.TryDelete(file);

            return files.Count();
        }

        public int ClearDeadMessages()
        {
            // The DeadMessages folder exists only after the first dead-letter move; before that,
            // Directory.GetFiles here and in DeadMessageCount throws.
            var files = Directory.GetFiles(Path.Combine(MessageFolder, "DeadMessages"), "*.mf");
            foreach (var file in files)
                FileHelper.TryDelete(file);

            return files.Count();
        }

        public int DeadMessageCount()
        {
            return Directory.GetFiles(Path.Combine(MessageFolder, "DeadMessages"), "*.mf").Count();
        }
    }

    class MessageFileIdManager : IMessageFileIdManager
    {
        private readonly string _msgFolder;
        /// <summary>
        /// Static, so every manager in the process shares one lock, even managers with different
        /// folders.
        /// </summary>
        private static readonly object syncRoot = new object();

        public MessageFileIdManager()
            : this(null) { }

        public MessageFileIdManager(string msgFolder)
        {
            _msgFolder = msgFolder;
        }

        private string MessageFolder
        {
            get
            {
                return _msgFolder ?? ContextManager.CurrentContext.Storage.MessageFolder;
            }
        }

        public SequentialFileId Next()
        {
            lock (syncRoot)
            {
                // DateTime.Now.Ticks counts 100 ns intervals of local time. Calls within the same
                // tick give the same base name, which is why an existing file leads to a suffix:
                // with ticks 1000 and 1000.mf present, the candidate becomes 1000_1, then 1000_2.
                var ticks = DateTime.Now.Ticks;
                var path = Path.Combine(MessageFolder, "{0}".FormatWith(ticks));

                var seq = 0;
                // After 100 taken suffixes the last path is returned even if it exists. The check
                // is for the path with the ".mf" extension that Put adds.
                while (File.Exists(path + ".mf") && seq < 100)
                {
                    seq++;
                    path = Path.Combine(MessageFolder, "{0}_{1}".FormatWith(ticks, seq));
                }

                var fileId = new SequentialFileId(path);
                return fileId;
            }
        }
    }
}
