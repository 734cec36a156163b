/*
 * Reads and writes documents as XML files in a document folder and serves a change queue of
 * document files from its Send subfolder. The folder comes from the constructor when one is given;
 * otherwise it is read from the current context on each access. Instances made by New always use
 * the context. GetFromChangeQueue returns the oldest valid document with its full path in
 * Filename. RemoveFromChangeQueue deletes that path, and MoveToPoisonQueue moves it into
 * Send\Poison.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using RenteFen.Client.Common.Errors;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileDocumentRepository : IDocumentRepository
    {
        private readonly string _docFolder;
        private readonly ILog _log;

        /// <summary>
        /// A null folder means the folder is taken from the current context each time.
        /// </summary>
        public FileDocumentRepository() : this(null)
        {
        }

        public FileDocumentRepository(string docFolder)
        {
            _docFolder = docFolder;
            _log = LogManager.GetLogger("FileDocumentRepository");
        }

        private string DocSendFolder
        {
            get { return Path.Combine(DocFolder, "Send"); }
        }

        private string DocFolder
        {
            get { return _docFolder ?? ContextManager.CurrentContext.Storage.DocumentFolder; }
        }

        public void Save(Document doc)
        {
            var file = Path.Combine(DocFolder, doc.GetKey() + ".xml");
            XmlFile.ExclusiveSave(doc.Data, file);
        }

        public IRepository New()
        {
            return new FileDocumentRepository();
        }

        /// <summary>
        /// Throws UserDataNotFoundException instead of returning null when &lt;guid&gt;.xml is
        /// absent from the folder.
        /// </summary>
        public Document Find(Guid docGuid)
        {
            string documentRoot = DocFolder;
            var file = Path.Combine(documentRoot, docGuid + ".xml");
            if (File.Exists(file))
            {
                return new Document(XmlFile.ExclusiveRead(file));
            }
            throw new UserDataNotFoundException("can not find document whose guid is " + docGuid);
        }

        public Document GetFromChangeQueue()
        {
            if (!Directory.Exists(DocSendFolder))
            {
                return null;
            }
            string file = null;
            try
            {
                var dirInfo = new DirectoryInfo(DocSendFolder);
                var firstInfo = (from f in dirInfo.GetFiles("*.xml")
                                 orderby f.CreationTime
                                 select f).FirstOrDefault();
                if (firstInfo == null)
                    return null;
                string fileName = Path.GetFileNameWithoutExtension(firstInfo.FullName);
                // Blank or 0 names are moved to Poison and the next oldest file is tried by
                // recursion, and so are parsed documents whose DocumentGuid is empty. An
                // XmlException while parsing poisons the file being read and returns null.
                if (string.IsNullOrWhiteSpace(fileName) || fileName == "0")
                {
                    SaveToPoison(firstInfo.FullName);
                    return GetFromChangeQueue(); // test next candidate
                }
                file = firstInfo.FullName;
                var doc = new Document(XmlFile.ExclusiveRead(firstInfo.FullName)) { Filename = firstInfo.FullName };
                if (doc.DocumentGuid == Guid.Empty)
                {
                    SaveToPoison(firstInfo.FullName);
                    return GetFromChangeQueue();
                }
                return doc;
            }
            catch (XmlException xmlException)
            {
                _log.Error(xmlException);
                SaveToPoison(file);
            }
            return null;
        }

        public void RemoveFromChangeQueue(Document doc)
        {
            // Deletes the full path stored by GetFromChangeQueue, not a path rebuilt from the
            // current folder.
            FileHelper.TryDelete(doc.Filename);
        }

        private void SaveToPoison(string file)
        {
            _log.Debug("poison document found " + file);
            string fileName = Path.GetFileName(file);
            if (fileName == null)
            {
                return;
            }
            var poisonFolder = Path.Combine(DocSendFolder, "Poison");
            if (!Directory.Exists(poisonFolder))
            {
                Directory.CreateDirectory(poisonFolder);
            }
            string destFile = Path.Combine(poisonFolder, fileName);

            // Copying with overwrite and then deleting replaces any same-named poisoned file,
            // which File.Move would refuse to do.
            File.Copy(file, destFile, true);
            File.Delete(file);
        }

        public void MoveToPoisonQueue(Document doc)
        {
            // Filename is set by GetFromChangeQueue. A document without it has no queued file to
            // move, so an ArgumentException is thrown.
            if (doc.Filename == null)
            {
                throw new ArgumentException("File name can not be null");
            }
            SaveToPoison(doc.Filename);
        }
    }
}
