// Stand-in for Outlook's folders and item collections (Microsoft.Office.Interop.Outlook): a tree of folders holding
// items in memory; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ItemsEvents_ItemAddEventHandler(object Item);
    public delegate void ItemsEvents_ItemChangeEventHandler(object Item);

    public partial class MAPIFolder
    {
        internal readonly ApplicationClass App;

        internal MAPIFolder(ApplicationClass app, MAPIFolder parent, string name)
        {
            App = app;
            Parent = parent;
            Name = name;
            EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant();
            Folders = new Folders(app, this);
            Items = new Items(this);
        }

        public Application Application => App;
        public string Name { get; set; }
        public string EntryID { get; }
        public string StoreID => "STORE";
        public object Parent { get; private set; }
        public Folders Folders { get; }
        public Items Items { get; }
        public Views Views { get; } = new Views();
        public View CurrentView => Views.Applied;
        public Store Store => new Store("Mailbox");
        public string FolderPath => (Parent is MAPIFolder p ? p.FolderPath : "") + "\\" + Name;
        /// <summary>Whether Outlook's address book lists the folder (a contacts folder's setting).</summary>
        public bool ShowAsOutlookAB { get; set; }
        /// <summary>What Items.Add makes here when no type is given: set by the folder's type (Folders.Add).</summary>
        internal OlItemType ItemType;

        public void Delete()
        {
            if (Parent is MAPIFolder p) p.Folders.Items.Remove(this);
            Parent = null;
        }
    }

    public partial class Folder : MAPIFolder
    {
        internal Folder(ApplicationClass app, MAPIFolder parent, string name) : base(app, parent, name) { }
    }

    public partial class Folders : IEnumerable
    {
        private readonly ApplicationClass _app;
        private readonly MAPIFolder _parent;
        internal readonly List<MAPIFolder> Items = new List<MAPIFolder>();

        internal Folders(ApplicationClass app, MAPIFolder parent) { _app = app; _parent = parent; }

        public int Count => Items.Count;

        public MAPIFolder this[object Index] => Index is string name
            ? Items.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("The attempted operation failed. An object could not be found.")
            : Items[Convert.ToInt32(Index) - 1];

        public MAPIFolder Add(string Name, object Type = null)
        {
            if (Items.Any(f => string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))) throw new COMException("Cannot create the folder.");
            var folder = new Folder(_app, _parent, Name);
            // As in Outlook: a calendar, contacts or tasks folder holds those items; one of no type given takes its parent's.
            folder.ItemType = Type == null ? _parent?.ItemType ?? OlItemType.olMailItem : (OlDefaultFolders)Convert.ToInt32(Type) switch
            {
                OlDefaultFolders.olFolderCalendar => OlItemType.olAppointmentItem,
                OlDefaultFolders.olFolderContacts => OlItemType.olContactItem,
                OlDefaultFolders.olFolderTasks => OlItemType.olTaskItem,
                _ => OlItemType.olMailItem
            };
            // As in Outlook, a folder shows a view from the start: the standard one of its type (view type 2 calendar, 7 people).
            var (view, viewType) = folder.ItemType switch
            {
                OlItemType.olAppointmentItem => ("Calendar", 2),
                OlItemType.olContactItem => ("People", 7),
                OlItemType.olTaskItem => ("Simple List", 0),
                _ => ("Compact", 0)
            };
            folder.Views.Add(view, viewType).Apply();
            Items.Add(folder);
            return folder;
        }

        public void Remove(int Index) => Items.RemoveAt(Index - 1);

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    public partial class Items : IEnumerable
    {
        private readonly MAPIFolder _folder;
        internal readonly List<OutlookItem> List = new List<OutlookItem>();

        internal Items(MAPIFolder folder) { _folder = folder; }

        public int Count => List.Count;
        public object this[object Index] => List[Convert.ToInt32(Index) - 1];

        public event ItemsEvents_ItemAddEventHandler ItemAdd;
        public event ItemsEvents_ItemChangeEventHandler ItemChange;

        public object Add(object Type = null)
        {
            var type = Type == null ? _folder.ItemType : (OlItemType)Convert.ToInt32(Type);
            var item = (OutlookItem)_folder.App.CreateItem(type);
            item.Home = _folder;
            return item;
        }

        internal void Put(OutlookItem item)
        {
            if (List.Contains(item)) { ItemChange?.Invoke(item); return; }
            List.Add(item);
            ItemAdd?.Invoke(item);
        }

        internal void Take(OutlookItem item)
        {
            List.Remove(item);
        }

        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
    }
}
