// Stand-in for Redemption's RDO objects (LEAPRedemption.LEAPRDOSession and what it gives): a session over the Outlook
// stand-in's store, the nickname (auto-complete) cache, messages and folders with a simple SQL-style Find.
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

        public RDOFolder GetRDOObjectFromOutlookObject(object OutlookObject) => new RDOFolder((MAPIFolder)OutlookObject);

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
