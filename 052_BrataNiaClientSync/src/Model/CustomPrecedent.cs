/*
 * Models custom precedents. CustomPrecedent wraps one full record keyed by its Version/RecordId
 * Guid, and CreateListEntry flattens it into a CustomPrecedentListEntry. That entry is a flat
 * CustomPrecedent element whose children are read back by name. CustomPrecedentList groups these
 * entries under a root keyed by its ProfileId attribute and saves them to a file with a timestamp
 * attribute.
 */
using System;
using System.Xml.Linq;
using BrataNia.Client.Sync.Helper;
using BrataNia.Common.Xml;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class CustomPrecedent : UserData<Guid>
    {
        public CustomPrecedent(XElement customPrecedentXml) : base(customPrecedentXml) { }

        public Guid CustomPrecedentGuid => GetKey();

        public string PrecedentId => Data.Get<string>("PrecedentId");

        public string PrecedentProfileId => Data.Get<string>("PrecedentProfileId");

        public string MatterTypeId => Data.Get<string>("MatterType_MatterTypeId");

        public long Version => Data.Get<long>("Version/BaseVersion");

        public override Guid GetKey() => Data.Get<Guid>("Version/RecordId");

        public string FileName { get; set; }

        /// <summary>
        /// Copies selected fields into a new flat element in the order listed.
        /// Version/InstanceGuid, Version/LastUpdate and Version/ModifiedUserId lose their Version
        /// parent, so the entry reads them as InstanceGuid, LastUpdate and ModifiedUserId. A source
        /// that Find does not locate comes back null, and XContainer.Add ignores null, so it is
        /// left out.
        /// </summary>
        public CustomPrecedentListEntry CreateListEntry()
        {
            var listEntry = new CustomPrecedentListEntry(new XElement("CustomPrecedent"));
            listEntry
                .AddEntryElement("RecordId",GetKey())
                .AddEntry(Data.Find("PrecedentId"))
                .AddEntryElement("Version", Data.GetOptional<string>("Version/BaseVersion"))
                .AddEntry(Data.Find("Name"))
                .AddEntry(Data.Find("FormNumber"))
                .AddEntry(Data.Find("Code"))
                .AddEntry(Data.Find("Parent_PrecedentId"))
                .AddEntry(Data.Find("MatterType_MatterTypeId"))
                .AddEntry(Data.Find("Shortcut_PrecedentId"))
                .AddEntry(Data.Find("PrecedentProfileId"))
                .AddEntry(Data.Find("DocumentType"))
                .AddEntry(Data.Find("Created"))
                .AddEntry(Data.Find("DeleteCode"))
                .AddEntry(Data.Find("Class"))
                .AddEntry(Data.Find("Version/InstanceGuid"))
                .AddEntry(Data.Find("Version/LastUpdate"))
                .AddEntry(Data.Find("Version/ModifiedUserId"))
                .AddEntry(GetLatestDocumentHash(Data))
                .AddEntry(Data.Find("UsedByPrecedentId"));
            return listEntry;
        }

        private XElement GetLatestDocumentHash(XElement data)
        {
            // With no LatestDocumentVersionId element or no FileHash attribute, the null goes into
            // new XElement and gives an empty FileHash element, so every list entry has that
            // child.
            var latestDocumentVersion = data.Find("DocumentVersions/LatestDocumentVersionId");
            var fileHash = latestDocumentVersion?.GetAttrOptional<string>("FileHash");
            return new XElement("FileHash", fileHash);
        }
    }

    public class CustomPrecedentListEntry : KeyedLeapData<string>
    {
        public CustomPrecedentListEntry(XElement customPrecedentListEntryXml) : base(customPrecedentListEntryXml) { }

        /// <summary>
        /// Entries are keyed by the RecordId text that CreateListEntry writes from the record Guid.
        /// </summary>
        public override string GetKey()  => CustomPrecedentId;

        public string CustomPrecedentId => Data.Get<string>("RecordId");

        public string PrecedentId => Data.GetOptional<string>("PrecedentId");

        public int? Version => Data.GetOptional<int?>("Version");

        public string Name => Data.GetOptional<string>("Name");

        public string FormNumber => Data.GetOptional<string>("FormNumber");

        public string Code => Data.GetOptional<string>("Code");

        public string ParentPrecedentId => Data.GetOptional<string>("Parent_PrecedentId");

        public string MatterTypeMatterTypeId => Data.GetOptional<string>("MatterType_MatterTypeId");

        public string ShortcutPrecedentId => Data.GetOptional<string>("Shortcut_PrecedentId");

        public string DocumentType => Data.GetOptional<string>("DocumentType");
        
        public string Created => Data.GetOptional<string>("Created");
        
        public int DeleteCode => Data.GetOptional<int>("DeleteCode");

        public string Class => Data.GetOptional<string>("Class");
        
        public string InstanceGuid => Data.GetOptional<string>("InstanceGuid");

        public string LastUpdate => Data.GetOptional<string>("LastUpdate");

        public string ModifiedUserId => Data.GetOptional<string>("ModifiedUserId");

        public string FileHash => Data.GetOptional<string>("FileHash");

        public string UsedByPrecedentId => Data.GetOptional<string>("UsedByPrecedentId");
        
        /// <summary>
        /// Wraps the value in a new element named by key and returns this for chaining.
        /// </summary>
        public CustomPrecedentListEntry AddEntryElement(string key, object value)
        {
            Data.Add(new XElement(key, value));
            return this;
        }

        /// <summary>
        /// Appends an existing element, or nothing when it is null, and returns this for chaining.
        /// </summary>
        public CustomPrecedentListEntry AddEntry(XElement entryXml)
        {
            Data.Add(entryXml);
            return this;
        }
    }

    public class CustomPrecedentList : UserData<string>
    {
        public CustomPrecedentList (XElement customPrecedentListXml) : base(customPrecedentListXml) { }

        /// <summary>
        /// Wraps every CustomPrecedent child again on each read.
        /// </summary>
        public List<CustomPrecedentListEntry> CustomPrecedentListEntries => Data.FindMany("CustomPrecedent").Select(record => new CustomPrecedentListEntry(record)).ToList();

        public string ProfileId => GetKey();

        /// <summary>
        /// The key is the root's ProfileId attribute, not a child element.
        /// </summary>
        public override string GetKey() => Data.GetAttr<string>("ProfileId");

        public void Save(string file)
        {
            Data.SetAttr(Timestamp.GetTagName(), Timestamp.GetTicksOfUtcNow());
            XmlFile.ExclusiveSave(Data, file);
        }
    }
}
