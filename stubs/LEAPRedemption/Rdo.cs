// Stand-in for Redemption's RDO objects (LEAPRedemption.LEAPRDOSession and what it gives): a session over the Outlook
// stand-in's store, the nickname (auto-complete) cache, messages (their attachments, named properties, sending) and
// folders with a simple SQL-style Find; an Outlook folder, item or attachment given gets its RDO object.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Microsoft.Office.Interop.Outlook;

namespace LEAPRedemption
{
    [ProgId("LEAPRedemption.LEAPRDOSession")]
    public partial class LEAPRDOSession
    {
        private static readonly Dictionary<NameSpace, List<RDONickname>> Caches = new Dictionary<NameSpace, List<RDONickname>>();
        private NameSpace _session;

        /// <summary>The Outlook session this one shares (Outlook's NameSpace.MAPIOBJECT).</summary>
        public object MAPIOBJECT { get => _session; set => _session = (NameSpace)value; }

        private NameSpace Session => _session ?? throw new COMException("The session is not logged on.");

        public void Logoff() => _session = null;

        public RDONicknames GetNicknames()
        {
            if (!Caches.TryGetValue(Session, out var list)) Caches[Session] = list = new List<RDONickname>();
            return new RDONicknames(list);
        }

        public RDOMail GetMessageFromId(string EntryID, object EntryIDStore = null, object Flags = null) =>
            new RDOMail((OutlookItem)Session.GetItemFromID(EntryID));

        /// <summary>The RDO object of the Outlook folder, item or attachment given.</summary>
        public object GetRDOObjectFromOutlookObject(object OutlookObject)
        {
            switch (OutlookObject)
            {
                case MAPIFolder folder: return new RDOFolder(folder);
                case OutlookItem item: return new RDOMail(item);
                case Attachment attachment: return new RDOAttachment(attachment);
                default: throw new COMException("The object is not an Outlook object.");
            }
        }

        public RDOFolder GetDefaultFolder(int FolderType) => new RDOFolder(Session.GetDefaultFolder((OlDefaultFolders)FolderType));
    }

    /// <summary>The nickname cache; changes are kept when Save is called.</summary>
    public partial class RDONicknames
    {
        private readonly List<RDONickname> _saved;
        private readonly List<RDONickname> _items;

        internal RDONicknames(List<RDONickname> saved) { _saved = saved; _items = saved.ToList(); }

        public int Count => _items.Count;
        public RDONickname this[int Index] => _items[Index - 1];

        public RDONickname Add(string Name, string Address)
        {
            var n = new RDONickname(Name, Address);
            _items.Add(n);
            return n;
        }

        public void Remove(int Index) => _items.RemoveAt(Index - 1);

        public void Save()
        {
            _saved.Clear();
            _saved.AddRange(_items);
        }
    }

    public partial class RDONickname
    {
        internal RDONickname(string name, string address) { Name = name; SmtpAddress = address; EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant(); }
        public string Name { get; }
        public string SmtpAddress { get; }
        public string EntryID { get; }
    }

    public partial class RDOMail
    {
        internal readonly OutlookItem Item;
        internal RDOMail(OutlookItem item) { Item = item; }
        public string EntryID => Item.EntryID;
        public string Subject => Item.Subject;
        public string Categories { get => Item.Categories; set => Item.Categories = value; }
        public RDOAttachments Attachments => new RDOAttachments(Item.Attachments);

        /// <summary>Below zero: the stand-in's mails are never encrypted.</summary>
        public int EncryptionKind => -1;

        /// <summary>A named property by the name Outlook's PropertyAccessor gives it; Nothing when it is not set.</summary>
        public object Fields(string Name)
        {
            try { return (object)Item.PropertyAccessor.GetProperty(Name); }
            catch (COMException) { return null; }
        }

        /// <summary>Sends through MAPI: the mail goes to Sent Items without Outlook's Send event.</summary>
        public void Send() => ((MailItem)Item).Submit();
    }

    public partial class RDOAttachments
    {
        private readonly Attachments _attachments;
        internal RDOAttachments(Attachments attachments) { _attachments = attachments; }
        public int Count => _attachments.Count;
        public RDOAttachment _Item(int Index) => new RDOAttachment(_attachments[Index]);
    }

    /// <summary>An attachment: its file name can be changed, and it is hidden when its PR_ATTACHMENT_HIDDEN is set.</summary>
    public partial class RDOAttachment
    {
        private readonly Attachment _attachment;
        internal RDOAttachment(Attachment attachment) { _attachment = attachment; }
        public string FileName { get => _attachment.FileName; set => _attachment.FileName = value; }
        public string DisplayName => _attachment.DisplayName;

        public bool Hidden
        {
            get
            {
                try { return Convert.ToBoolean((object)_attachment.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x7FFE000B")); }
                catch (COMException) { return false; }
            }
        }

        public void SaveAsFile(string Path) => _attachment.SaveAsFile(Path);
    }

    public partial class RDOFolder
    {
        private readonly MAPIFolder _folder;
        internal RDOFolder(MAPIFolder folder) { _folder = folder; }
        public string EntryID => _folder.EntryID;
        public RDOItems Items => new RDOItems(_folder);
    }

    public partial class RDOItems
    {
        private readonly MAPIFolder _folder;
        internal RDOItems(MAPIFolder folder) { _folder = folder; }

        public int Count => _folder.Items.Count;

        /// <summary>The first item matching "SELECT … FROM Folder WHERE Property = 'value'"; Nothing when none does.</summary>
        public RDOMail Find(string Filter)
        {
            var m = Regex.Match(Filter, @"WHERE\s+(\w+)\s*=\s*'((?:[^']|'')*)'", RegexOptions.IgnoreCase);
            if (!m.Success) throw new COMException("The filter is not understood: " + Filter);
            var property = m.Groups[1].Value;
            var value = m.Groups[2].Value.Replace("''", "'");
            foreach (OutlookItem item in _folder.Items)
            {
                var p = item.GetType().GetProperty(property);
                if (p != null && Equals(Convert.ToString(p.GetValue(item)), value)) return new RDOMail(item);
            }
            return null;
        }
    }
}
