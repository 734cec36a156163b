/*
 * Handles UpdateMatterDocListEntry messages. It reads the matter id from the entry XML, builds the
 * MatterDocList for that matter, and adds or replaces the parsed entry there while firing a change
 * notification.
 */
using System;
using System.IO;
using System.Threading;
using System.Xml.Linq;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Messaging.Handlers
{
    internal class UpdateDocListEntryMessageHandler : IMessageHandler
    {
        private readonly string _matterFolder;
        public UpdateDocListEntryMessageHandler():
            this(null)
        {
        }

        public UpdateDocListEntryMessageHandler(string matterFolder)
        {
            _matterFolder = matterFolder;
        }

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.UpdateMatterDocListEntry;
        }

        public void Handle(Message message)
        {
            XElement docListEntryXml = XElement.Parse(message.MessageXml);
            // The MatterId element inside the entry XML selects which matter's doc list is
            // changed, so one message affects exactly one matter's list.
            var matterId = XmlHelper.Get<Guid>(docListEntryXml, "MatterId");
            var docList = new MatterDocList(matterId);
            var f = new MatterDocListEntry(docListEntryXml);
            docList.AddOrReplaceAndFireChangeNotification(f);
        }

        private static Stream CreateOrOpen(string docListFile)
        {
            int i = 0;
            FileMode fileMode = File.Exists(docListFile) ? FileMode.Open : FileMode.Create;
            while (i < 10)
            {
                Stream fs;
                try
                {
                    fs = File.Open(docListFile, fileMode, FileAccess.ReadWrite, FileShare.None);
                    return fs;
                }
                catch (IOException)
                {
                    i++;
                    Thread.Sleep(500);
                }
            }
            throw new System.Exception("Cannot lock the file " + docListFile);
        }

    }
}
