// Stand-in for Outlook's Application and NameSpace (Microsoft.Office.Interop.Outlook): an in-memory mail store with
// the default folders, made by CreateObject("Outlook.Application") or new Application(); only the members the parts call.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ApplicationEvents_11_QuitEventHandler();

    /// <summary>Outlook's application, an interface with its coclass as in Outlook, since its Quit is both a method and an event.</summary>
    [ComImport, Guid("00063001-0000-0000-C000-000000000046"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application, ApplicationEvents_11_Event { }

    public interface _Application
    {
        NameSpace Session { get; }
        string Name { get; }
        string Version { get; }
        Explorers Explorers { get; }
        Inspectors Inspectors { get; }
        TimeZones TimeZones { get; }
        NameSpace GetNamespace(string Type);
        object CreateItem(OlItemType ItemType);
        Explorer ActiveExplorer();
        Inspector ActiveInspector();
        void Quit();
    }

    public interface ApplicationEvents_11_Event
    {
        event ApplicationEvents_11_QuitEventHandler Quit;
    }

    [ProgId("Outlook.Application")]
    public partial class ApplicationClass : Application
    {
        /// <summary>The Outlook that started last (what Redemption's current-user object reads).</summary>
        internal static ApplicationClass Current;

        public ApplicationClass()
        {
            Current = this;
            Session = new NameSpace(this);
            Explorers = new Explorers(this);
            Inspectors = new Inspectors(this);
        }

        public NameSpace Session { get; }
        public string Name => "Outlook";
        public string Version => "16.0.0.0";
        public Explorers Explorers { get; }
        public Inspectors Inspectors { get; }
        public TimeZones TimeZones { get; } = new TimeZones();

        public NameSpace GetNamespace(string Type) => Session;

        /// <summary>A new unsaved item of the type.</summary>
        public object CreateItem(OlItemType ItemType)
        {
            switch (ItemType)
            {
                case OlItemType.olMailItem: return new MailItem(this);
                case OlItemType.olAppointmentItem: return new AppointmentItem(this);
                case OlItemType.olTaskItem: return new TaskItemClass(this);
                case OlItemType.olContactItem: return new ContactItem(this);
                default: throw new COMException("The stand-in makes no item of type " + ItemType);
            }
        }

        public Explorer ActiveExplorer() => Explorers.Items.LastOrDefault();
        public Microsoft.Office.Core.COMAddIns COMAddIns { get; } = new Microsoft.Office.Core.COMAddIns();
        public Microsoft.Office.Core.LanguageSettings LanguageSettings { get; } = new Microsoft.Office.Core.LanguageSettings();

        /// <summary>A new mail item from a file the stand-in saved with SaveAs (its subject, body and recipients).</summary>
        public object CreateItemFromTemplate(string TemplatePath, object InFolder = null)
        {
            var x = System.Xml.Linq.XDocument.Load(TemplatePath).Root;
            var mail = new MailItem(this) { Subject = (string)x.Element("subject") ?? "", Body = (string)x.Element("body") ?? "" };
            foreach (var r in x.Elements("recipient")) mail.Recipients.Add(r.Value).Type = (int)r.Attribute("type");
            return mail;
        }
        public Inspector ActiveInspector() => Inspectors.Active;

        private ApplicationEvents_11_QuitEventHandler _quit;
        event ApplicationEvents_11_QuitEventHandler ApplicationEvents_11_Event.Quit { add => _quit += value; remove => _quit -= value; }

        public void Quit()
        {
            foreach (var i in Inspectors.Items.ToList()) i.Close(OlInspectorClose.olDiscard);
            _quit?.Invoke();
        }
    }

    public partial class NameSpace
    {
        private readonly ApplicationClass _app;
        private readonly Dictionary<OlDefaultFolders, Folder> _defaults = new Dictionary<OlDefaultFolders, Folder>();

        internal NameSpace(ApplicationClass app)
        {
            _app = app;
            var store = new Folder(app, null, "Mailbox");
            Folders = new Folders(app, null);
            Folders.Items.Add(store);
            foreach (var f in new[] { (OlDefaultFolders.olFolderInbox, "Inbox"), (OlDefaultFolders.olFolderSentMail, "Sent Items"),
                         (OlDefaultFolders.olFolderDrafts, "Drafts"), (OlDefaultFolders.olFolderDeletedItems, "Deleted Items"),
                         (OlDefaultFolders.olFolderOutbox, "Outbox"), (OlDefaultFolders.olFolderCalendar, "Calendar"),
                         (OlDefaultFolders.olFolderContacts, "Contacts"), (OlDefaultFolders.olFolderTasks, "Tasks") })
                _defaults[f.Item1] = (Folder)store.Folders.Add(f.Item2, f.Item1);
            CurrentUser = new Recipient(app, "Current User", "user@localhost");
        }

        public Application Application => _app;
        public Folders Folders { get; }
        public Recipient CurrentUser { get; }
        public object MAPIOBJECT => this;
        public Categories Categories { get; } = new Categories();
        public string CurrentProfileName => "Outlook";
        public Accounts Accounts => new Accounts(CurrentUser);
        public AddressLists AddressLists { get; } = new AddressLists();
        public SelectNamesDialog GetSelectNamesDialog() => new SelectNamesDialog(_app);
        public NameSpace Session => this;

        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType) => _defaults[FolderType];

        public object GetItemFromID(string EntryIDItem, object EntryIDStore = null) =>
            AllFolders(Folders.Items).SelectMany(f => f.Items.List).FirstOrDefault(i => i.EntryID == EntryIDItem)
            ?? throw new COMException("The operation failed. An object could not be found.", unchecked((int)0x8004010F));

        private static IEnumerable<MAPIFolder> AllFolders(IEnumerable<MAPIFolder> folders) =>
            folders.SelectMany(f => new[] { f }.Concat(AllFolders(f.Folders.Items)));

        public void Logon(object Profile = null, object Password = null, object ShowDialog = null, object NewSession = null) { }
    }
}
