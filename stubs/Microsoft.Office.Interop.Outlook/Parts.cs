// Stand-in for Outlook's recipients, attachments, properties, inspectors, explorers and selections
// (Microsoft.Office.Interop.Outlook): plain state held in memory (the active inspector is the one last shown or
// activated); only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Recipients : IEnumerable
    {
        private readonly OutlookItem _item;
        internal readonly List<Recipient> List = new List<Recipient>();

        internal Recipients(OutlookItem item) { _item = item; }

        public int Count => List.Count;
        public Recipient this[object Index] => List[Convert.ToInt32(Index) - 1];

        public Recipient Add(string Name)
        {
            var r = new Recipient(_item.App, Name, Name);
            List.Add(r);
            return r;
        }

        public void Remove(int Index) => List.RemoveAt(Index - 1);

        public bool ResolveAll() => List.All(r => r.Resolve());

        internal string Joined(OlMailRecipientType type) => string.Join("; ", List.Where(r => r.Type == (int)type).Select(r => r.Name));

        internal void Replace(OlMailRecipientType type, string names)
        {
            List.RemoveAll(r => r.Type == (int)type);
            foreach (var n in (names ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(n => n.Trim()))
                Add(n).Type = (int)type;
        }

        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
    }

    /// <summary>A recipient: a name that resolves when it is an e-mail address.</summary>
    public partial class Recipient
    {
        private readonly ApplicationClass _app;
        internal Recipient(ApplicationClass app, string name, string address) { _app = app; Name = name; Address = address; }

        public string Name { get; }
        public string Address { get; private set; }
        public int Type { get; set; } = (int)OlMailRecipientType.olTo;
        public bool Resolved { get; private set; }
        public AddressEntry AddressEntry => new AddressEntry(Name, Address);
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessor();

        /// <summary>A name resolves when it is an e-mail address; the resolved entry carries its SMTP address property.</summary>
        public bool Resolve()
        {
            Resolved = Address.Contains("@");
            if (Resolved) PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E", Address);
            return Resolved;
        }
    }

    public partial class AddressEntry
    {
        internal AddressEntry(string name, string address) { Name = name; Address = address; }

        public string Name { get; }
        public string Address { get; }
        public OlAddressEntryUserType AddressEntryUserType => OlAddressEntryUserType.olSmtpAddressEntry;
    }

    public partial class Attachments : IEnumerable
    {
        internal readonly OutlookItem Owner;
        internal readonly List<Attachment> List = new List<Attachment>();

        internal Attachments(OutlookItem item) { Owner = item; }

        public int Count => List.Count;
        public Attachment this[object Index] => List[Convert.ToInt32(Index) - 1];

        /// <summary>Attaches a copy of the file (its bytes are kept with the item).</summary>
        public Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null)
        {
            var path = Convert.ToString(Source);
            if (!File.Exists(path)) throw new COMException("Cannot find this file. Verify the path and file name are correct.");
            var a = new Attachment(this, Path.GetFileName(path), File.ReadAllBytes(path)) { DisplayName = DisplayName as string ?? Path.GetFileName(path) };
            List.Add(a);
            return a;
        }

        internal void Copy(Attachment a) => List.Add(new Attachment(this, a.FileName, a.Content) { DisplayName = a.DisplayName });

        public void Remove(int Index) => List.RemoveAt(Index - 1);

        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
    }

    public partial class Attachment
    {
        private readonly Attachments _owner;
        internal readonly byte[] Content;

        internal Attachment(Attachments owner, string fileName, byte[] content) { _owner = owner; FileName = fileName; Content = content; }

        public string FileName { get; internal set; }
        public string DisplayName { get; set; }
        public int Size => Content.Length;
        public int Index => _owner.List.IndexOf(this) + 1;
        public OlAttachmentType Type => OlAttachmentType.olByValue;
        public object Parent => _owner.Owner;

        /// <summary>Where Outlook keeps the attachment while it is open: a copy in the temporary folder.</summary>
        public string GetTemporaryFilePath()
        {
            var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "OutlookTemp", FileName);
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path));
            SaveAsFile(path);
            return path;
        }
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessor();
        /// <summary>Writes the attachment's bytes; a path with Windows' long-path prefix (\\?\) is the path after it.</summary>
        public void SaveAsFile(string Path) => File.WriteAllBytes(Path.StartsWith(@"\\?\") ? Path.Substring(4) : Path, Content);
        public void Delete() => _owner.List.Remove(this);
    }

    /// <summary>The attachments selected in a reading pane.</summary>
    public partial class AttachmentSelection : IEnumerable
    {
        private readonly List<Attachment> _items;
        internal AttachmentSelection(IEnumerable<Attachment> items) { _items = items.ToList(); }
        public int Count => _items.Count;
        public Attachment this[int Index] => _items[Index - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>MAPI properties by their schema name; reading one never set fails as in Outlook.</summary>
    public partial class PropertyAccessor
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Dynamic, as the embedded interop type gives it.</summary>
        public dynamic GetProperty(string SchemaName) =>
            _values.TryGetValue(SchemaName, out var v) ? v : throw new COMException("The property \"" + SchemaName + "\" is unknown or cannot be found.");

        public void SetProperty(string SchemaName, object Value) => _values[SchemaName] = Value;

        public void DeleteProperty(string SchemaName) => _values.Remove(SchemaName);
    }

    public partial class UserProperties : IEnumerable
    {
        private readonly OutlookItem _item;
        internal readonly List<UserProperty> List = new List<UserProperty>();

        internal UserProperties(OutlookItem item) { _item = item; }

        public int Count => List.Count;
        public UserProperty this[object Index] => Index is string name ? Find(name) : List[Convert.ToInt32(Index) - 1];

        public UserProperty Add(string Name, object Type = null, object AddToFolderFields = null, object DisplayFormat = null)
        {
            var p = Find(Name) ?? new UserProperty(_item, Name);
            if (!List.Contains(p)) List.Add(p);
            return p;
        }

        public UserProperty Find(string Name, object Custom = null) => List.FirstOrDefault(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase));

        public void Remove(int Index) => List.RemoveAt(Index - 1);

        public IEnumerator GetEnumerator() => List.ToList().GetEnumerator();
    }

    public partial class UserProperty
    {
        private readonly OutlookItem _item;
        private object _value;
        internal UserProperty(OutlookItem item, string name) { _item = item; Name = name; }

        public string Name { get; }

        public object Value
        {
            get => _value;
            set { _value = value; (_item as TaskItemClass)?.CustomChanged(Name); }
        }

        public void Delete() => _item.UserProperties.List.Remove(this);
    }

    public delegate void InspectorsEvents_NewInspectorEventHandler(Inspector Inspector);

    public partial class Inspectors : IEnumerable
    {
        private readonly ApplicationClass _app;
        internal readonly List<Inspector> Items = new List<Inspector>();
        private readonly List<Inspector> _front = new List<Inspector>();

        internal Inspectors(ApplicationClass app) { _app = app; }

        /// <summary>The window the user is in: of the open inspectors, the one last shown or activated.</summary>
        internal Inspector Active => _front.LastOrDefault();

        internal void ToFront(Inspector inspector)
        {
            if (!Items.Contains(inspector)) return;
            _front.Remove(inspector);
            _front.Add(inspector);
        }

        public int Count => Items.Count;
        public Inspector this[object Index] => Items[Convert.ToInt32(Index) - 1];

        public event InspectorsEvents_NewInspectorEventHandler NewInspector;

        /// <summary>The item's inspector; shown ones are listed and announced as in Outlook.</summary>
        internal Inspector For(OutlookItem item, bool show)
        {
            var inspector = Items.FirstOrDefault(i => i.CurrentItem == item);
            if (inspector == null)
            {
                inspector = new Inspector(item);
                if (!show) return inspector;
                Items.Add(inspector);
                NewInspector?.Invoke(inspector);
            }
            if (show) ToFront(inspector);
            return inspector;
        }

        internal void Closed(OutlookItem item)
        {
            Items.RemoveAll(i => i.CurrentItem == item);
            _front.RemoveAll(i => i.CurrentItem == item);
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    public partial class Inspector
    {
        private static Microsoft.Office.Interop.Word.Application _word;
        private Microsoft.Office.Interop.Word.Document _editor;

        internal Inspector(OutlookItem item) { Item = item; }

        internal readonly OutlookItem Item;

        /// <summary>The Word document that edits the item's body (object, as Outlook gives it); saving the item takes its text back.</summary>
        public object WordEditor
        {
            get
            {
                if (_editor != null) return _editor;
                _word = _word ?? new Microsoft.Office.Interop.Word.Application();
                _editor = _word.Documents.Add();
                _editor.Content.Text = Item.Body;
                _editor.Saved = true;
                return _editor;
            }
        }

        internal void TakeBody()
        {
            if (_editor != null && !_editor.Saved) { Item.Body = _editor.Content.Text; _editor.Saved = true; }
        }
        public object CurrentItem => Item;
        public string Caption => Item.Subject;
        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBars();
        public void Display(object Modal = null) => Item.Display(Modal);
        public void Close(OlInspectorClose SaveMode) => Item.Close(SaveMode);
        public void Activate() => Item.App.Inspectors.ToFront(this);
    }

    public partial class Selection : IEnumerable
    {
        internal readonly List<object> Items = new List<object>();

        public int Count => Items.Count;
        public object this[object Index] => Items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }
}

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Categories : IEnumerable
    {
        private readonly List<Category> _items = new List<Category>();

        public int Count => _items.Count;
        public Category this[object Index] => Index is string name ? _items.FirstOrDefault(c => c.Name == name) : _items[Convert.ToInt32(Index) - 1];

        public Category Add(string Name, object Color = null, object ShortcutKey = null)
        {
            var c = new Category(Name, Color == null ? OlCategoryColor.olCategoryColorNone : (OlCategoryColor)Convert.ToInt32(Color));
            _items.Add(c);
            return c;
        }

        public void Remove(object Index) => _items.Remove(this[Index]);
        public IEnumerator GetEnumerator() => _items.ToList().GetEnumerator();
    }

    public partial class Category
    {
        internal Category(string name, OlCategoryColor color) { Name = name; Color = color; }
        public string Name { get; set; }
        public string CategoryID { get; } = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}";
        public OlCategoryColor Color { get; set; }
        public int CategoryBorderColor => 0;
        public int CategoryGradientBottomColor => 0;
    }

    public partial class Store
    {
        internal Store(string name) { DisplayName = name; }
        public string DisplayName { get; }
        public string StoreID => "STORE";
    }

    public partial class TimeZones : IEnumerable
    {
        /// <summary>A time zone by its Windows id (as the system knows it); an unknown id fails as in Outlook.</summary>
        public TimeZone this[object Index]
        {
            get
            {
                try { return new TimeZone(TimeZoneInfo.FindSystemTimeZoneById(Convert.ToString(Index))); }
                catch (Exception) { throw new COMException("The time zone " + Index + " is not known."); }
            }
        }

        public int Count => TimeZoneInfo.GetSystemTimeZones().Count;
        public IEnumerator GetEnumerator() => TimeZoneInfo.GetSystemTimeZones().Select(z => new TimeZone(z)).GetEnumerator();
    }

    public partial class TimeZone
    {
        internal readonly TimeZoneInfo Info;
        internal TimeZone(TimeZoneInfo info) { Info = info; }
        public string ID => Info.Id;
        public string Name => Info.DisplayName;
    }

    public partial class Views : IEnumerable
    {
        internal readonly List<View> Items = new List<View>();

        public int Count => Items.Count;
        public View this[object Index] => Index is string name ? Items.FirstOrDefault(v => v.Name == name) : Items[Convert.ToInt32(Index) - 1];

        public View Add(string Name, object ViewType = null, object SaveOption = null)
        {
            var v = new View(this, Name) { ViewType = ViewType == null ? 0 : Convert.ToInt32(ViewType), SaveOption = SaveOption == null ? 0 : Convert.ToInt32(SaveOption) };
            Items.Add(v);
            return v;
        }

        internal View Applied;
        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    /// <summary>A folder view: its definition is XML the add-ins copy between folders.</summary>
    public partial class View
    {
        private readonly Views _views;
        internal View(Views views, string name) { _views = views; Name = name; }

        public string Name { get; set; }
        public int ViewType { get; set; }
        public int SaveOption { get; set; }
        public string XML { get; set; } = "<view/>";
        public void Save() { }
        public void Apply() => _views.Applied = this;
    }

    public partial class NavigationPane
    {
        internal NavigationPane(ApplicationClass app) { Modules = new NavigationModules(app); }
        public NavigationModules Modules { get; }
    }

    public partial class NavigationModules
    {
        private readonly ApplicationClass _app;
        internal NavigationModules(ApplicationClass app) { _app = app; }
        public NavigationModule GetNavigationModule(OlNavigationModuleType ModuleType) => new NavigationModule(_app, ModuleType);
    }

    /// <summary>A module of the navigation pane; the calendar module has one group, "My Calendars", with the calendar folder.</summary>
    public partial class NavigationModule
    {
        internal NavigationModule(ApplicationClass app, OlNavigationModuleType type)
        {
            NavigationGroups = new NavigationGroups(new NavigationGroup("My Calendars", app.Session.GetDefaultFolder(OlDefaultFolders.olFolderCalendar)));
        }

        public NavigationGroups NavigationGroups { get; }
    }

    public partial class NavigationGroups : IEnumerable
    {
        internal readonly List<NavigationGroup> Items;
        internal NavigationGroups(params NavigationGroup[] groups) { Items = groups.ToList(); }
        public int Count => Items.Count;
        public NavigationGroup this[object Index] => Items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    /// <summary>A group of folders; a folder a test adds under the calendar shows here as a shared calendar.</summary>
    public partial class NavigationGroup
    {
        private readonly MAPIFolder _calendar;
        internal NavigationGroup(string name, MAPIFolder calendar) { Name = name; _calendar = calendar; }

        public string Name { get; }
        public NavigationFolders NavigationFolders() => new NavigationFolders(new[] { _calendar }.Concat(_calendar.Folders.Items));
    }

    public partial class NavigationFolders : IEnumerable
    {
        private readonly List<NavigationFolder> _items;
        internal NavigationFolders(IEnumerable<MAPIFolder> folders) { _items = folders.Select(f => new NavigationFolder(f)).ToList(); }
        public int Count => _items.Count;
        public NavigationFolder this[object Index] => _items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class NavigationFolder
    {
        internal NavigationFolder(MAPIFolder folder) { Folder = folder; }
        public MAPIFolder Folder { get; }
        public string DisplayName => Folder.Name;
    }
}

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>The mail accounts of the profile: the current user's one.</summary>
    public partial class Accounts : IEnumerable
    {
        private readonly List<Account> _items;
        internal Accounts(Recipient user) { _items = new List<Account> { new Account(user) }; }
        public int Count => _items.Count;
        public Account this[object Index] => _items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class Account
    {
        internal Account(Recipient user) { CurrentUser = user; }
        public Recipient CurrentUser { get; }
        public string DisplayName => CurrentUser.Address;
        public string SmtpAddress => CurrentUser.Address;
        public string UserName => CurrentUser.Name;
    }

    public partial class AddressLists : IEnumerable
    {
        private readonly List<AddressList> _items = new List<AddressList> { new AddressList("Contacts") };
        public int Count => _items.Count;
        public AddressList this[object Index] => Index is string name ? _items.FirstOrDefault(a => a.Name == name) : _items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    public partial class AddressList
    {
        internal AddressList(string name) { Name = name; }
        public string Name { get; }
    }

    /// <summary>Outlook's address-book dialog; the stand-in shows none, so Display gives false (cancelled) and leaves Recipients as set.</summary>
    public partial class SelectNamesDialog
    {
        internal SelectNamesDialog(ApplicationClass app) { Recipients = new Recipients(new MailItem(app)); }
        public Recipients Recipients { get; }
        public AddressList InitialAddressList { get; set; }
        public bool ShowOnlyInitialAddressList { get; set; }
        public void SetDefaultDisplayMode(int defaultMode) { }
        public bool Display() => false;
    }
}
