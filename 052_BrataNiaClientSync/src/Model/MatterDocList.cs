/*
 * Maintains a matter's document list file on disk and can also push a change file plus a
 * FileChange message through the communicator. Add, remove and save share one static lock, so
 * within a process only one of them edits any matter's list file at a time. Each edit reads the
 * whole file, changes it in memory and writes it back. The notification variants make that edit
 * first, then write the change file outside the lock.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterDocList
    {
        private static readonly object syncRoot = new object();

        private readonly Guid _matterGuid;
        private readonly string _matterFolder;
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        public MatterDocList(Guid matterGuid) :
            this(matterGuid, null, null)
        {
        }

        public MatterDocList(Guid matterGuid, string matterFolder, INordeDorCommunicator nordeDorCommunicator)
        {
            _matterGuid = matterGuid;
            _matterFolder = matterFolder;
            // A null communicator is resolved from the object builder, so the single-argument
            // constructor still gets one. That constructor's null folder means the path is taken
            // from the current context on each call.
            _nordeDorCommunicator = nordeDorCommunicator ?? ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public void AddOrReplace(MatterDocListEntry entry)
        {
            lock (syncRoot)
            {
                var docListFilename = GetDocListFileName();

                if (File.Exists(docListFilename))
                {
                    var xml = XmlFile.ExclusiveRead(docListFilename);
                    // Matches an existing Document by its RecordId child, so adding the same
                    // document again replaces it instead of duplicating it.
                    var oldEntry = xml.Find(string.Format("Document[RecordId=\"{0}\"]", entry.DocumentGuid));
                    if (oldEntry != null)
                    {
                        oldEntry.Remove();
                    }
                    xml.Add(entry.Data);
                    XmlFile.ExclusiveSave(xml, docListFilename);
                }
                else
                {
                    // When there is no file yet, a new Documents root is created that holds only
                    // this entry.
                    var xml = new XElement("Documents");
                    xml.Add(entry.Data);
                    XmlFile.ExclusiveSave(xml, docListFilename);
                }
            }
        }

        public void AddOrReplaceAndFireChangeNotification(MatterDocListEntry entry)
        {
            AddOrReplace(entry);

            var messagePushFolder = ContextManager.CurrentContext.Storage.ListUpdateFolder;
            var ticks = DateTime.Now.Ticks;

            // The name is built from the current ticks and the document GUID. The message is
            // queued only when ExclusiveSave reports success.
            var messagePushFilePath = Path.Combine(messagePushFolder, ticks + "_" + entry.DocumentGuid + "_D.xml");
            if (XmlFile.ExclusiveSave(entry.Data, messagePushFilePath))
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> {messagePushFilePath}
                });
            }
        }

        public void Remove(Guid searchOrDocumentGuid)
        {
            lock (syncRoot)
            {
                var docListFilename = GetDocListFileName();
                // No file means nothing to remove. Otherwise the file is saved back even when no
                // entry matched.
                if(!File.Exists(docListFilename))
                    return;

                var xml = XmlFile.ExclusiveRead(docListFilename);
                var oldEntry = xml.Find(string.Format("Document[RecordId=\"{0}\"]", searchOrDocumentGuid));
                if (oldEntry != null)
                {
                    oldEntry.Remove();
                }

                XmlFile.ExclusiveSave(xml, docListFilename);
            }

        }

        public void RemoveAndFireChangeNotification(Guid searchOrDocumentGuid)
        {
            Remove(searchOrDocumentGuid);

            var messagePushFolder = ContextManager.CurrentContext.Storage.ListUpdateFolder;
            var ticks = DateTime.Now.Ticks;

            var messagePushFilePath = Path.Combine(messagePushFolder,ticks + "_" + searchOrDocumentGuid + "_D.xml");

            // The notification goes out even when the list file did not exist, because Remove
            // returns silently in that case. Its XML carries an Action='Remove' attribute plus
            // both ids.
            var xml = new XElement("Document",
                new XAttribute("Action", "Remove"),
                new XElement("RecordId", searchOrDocumentGuid),
                new XElement("MatterId", _matterGuid)
            );
            if (XmlFile.ExclusiveSave(xml, messagePushFilePath))
            {
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> { messagePushFilePath }
                });
            }
        }

        public void Save(XElement docListXml)
        {
            // Overwrites the whole list file with the given XML, without merging existing entries.
            var docListFilename = GetDocListFileName();
            lock (syncRoot)
            {
                XmlFile.ExclusiveSave(docListXml, docListFilename);
            }
        }

        private string GetDocListFileName()
        {
            // For matter GUID g, the file is '{g}_DocList.xml' in the given folder or, if none was
            // given, in the context's MatterFolder.
            return Path.Combine(_matterFolder ?? ContextManager.CurrentContext.Storage.MatterFolder,
                String.Format("{0}_DocList.xml", _matterGuid));
        }
    }

}
