/*
 * Wraps document XML for the sync model: a document record keyed by its version record id, a
 * compact encoded form that expands into a list entry, and an in-memory document list that
 * replaces entries by record id. EncodedDocument.Decode produces a DocumentListEntry, and
 * DocumentList.AddOrReplace uses that entry's key to drop any older entry before appending the new
 * one.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Document : UserData<Guid>
    {
        public Document(XElement docXml) : base(docXml)
        {
        }

        public Guid DocumentGuid
        {
            get { return GetKey(); }
        }

        /// <summary>
        /// The key is nested under Version, unlike DocumentListEntry, which reads a top-level
        /// RecordId.
        /// </summary>
        public override Guid GetKey()
        {
            return Data.Get<Guid>("Version/RecordId");

        }

        public Guid GetMatterGuid()
        {
            return Data.Get<Guid>("MatterId");
        }

        /// <summary>
        /// Filename lives only on this object and is not written into the XML.
        /// </summary>
        public string Filename { get; set; }
    }

    public class EncodedDocument : UserData
    {
        public EncodedDocument(XElement encodedXml) : base(encodedXml)
        {
        }

        public DocumentListEntry Decode()
        {
            // Copies each short element into a named one: RecordId and BaseVersion come from
            // Version, DeleteCode from b and Name from c. Each optional element becomes an empty
            // element when GetOptional gives null, so every decoded entry carries the full set of
            // child elements.
            return new DocumentListEntry(new XElement("Document",
                new XElement("RecordId", Data.Get<string>("Version/RecordId")),
                new XElement("DeleteCode", Data.Get<int>("b")),
                new XElement("Name", Data.Get<string>("c")),
                new XElement("ToFrom", Data.GetOptional<string>("x") ?? String.Empty),
                new XElement("Type", Data.GetOptional<string>("t") ?? String.Empty),
                new XElement("TransferType", Data.GetOptional<string>("f") ?? String.Empty),
                new XElement("TransferStatus", Data.GetOptional<string>("g") ?? String.Empty),
                new XElement("TransferMode", Data.GetOptional<string>("h") ?? String.Empty),
                new XElement("Created", Data.GetOptional<string>("i") ?? String.Empty),
                new XElement("StaffInitials", Data.GetOptional<string>("j") ?? String.Empty),
                new XElement("Folder_FolderId", Data.GetOptional<string>("k") ?? String.Empty),
                new XElement("BaseVersion", Data.Get<string>("Version/BaseVersion"))
           )); 
        }

        public Guid MatterGuid
        {
            get
            {
                return Data.Get<Guid>("MatterId");
            }
        }
    }

    public class DocumentList : UserData
    {
        public DocumentList(XElement doclistXml) : base(doclistXml)
        {
        }

        public void AddOrReplace(DocumentListEntry entry)
        {
            // Only the element Find returns is removed, and the new entry is always appended at
            // the end rather than put back in the old position.
            var oldEntry = Data.Find(string.Format("Document[RecordId=\"{0}\"]", entry.DocumentId));
            if (oldEntry != null)
            {
                oldEntry.Remove();
            }

            Data.Add(entry.Data);
        }
    }
    public class DocumentListEntry : UserData<Guid>
    {
        public DocumentListEntry(XElement docListEntryXml) : base(docListEntryXml)
        {
        }
        public Guid DocumentId { 
            get { return GetKey(); }
        }

        public override Guid GetKey()
        {
            return Data.Get<Guid>("RecordId");

        }
    }

    public class DocumentHistoryList : UserData
    {
        public DocumentHistoryList(XElement data)
            : base(data)
        {
        }
    }
}
