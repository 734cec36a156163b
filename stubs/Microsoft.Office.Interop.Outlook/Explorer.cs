// Stand-in for Outlook's explorers (Microsoft.Office.Interop.Outlook): windows on a folder with a selection; an
// interface with its coclass as in Outlook, since Close and Activate are both methods and events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ExplorerEvents_10_ActivateEventHandler();
    public delegate void ExplorerEvents_10_DeactivateEventHandler();
    public delegate void ExplorerEvents_10_CloseEventHandler();
    public delegate void ExplorerEvents_10_FolderSwitchEventHandler();
    public delegate void ExplorerEvents_10_SelectionChangeEventHandler();
    public delegate void ExplorerEvents_10_ViewSwitchEventHandler();
    public delegate void ExplorerEvents_10_BeforeItemPasteEventHandler(ref object ClipboardContent, MAPIFolder Target, ref bool Cancel);
    public delegate void ExplorerEvents_10_InlineResponseEventHandler(object Item);
    public delegate void ExplorerEvents_10_InlineResponseCloseEventHandler();
    public delegate void ExplorersEvents_NewExplorerEventHandler(Explorer Explorer);

    [ComImport, Guid("00063003-0000-0000-C000-000000000046"), CoClass(typeof(ExplorerClass))]
    public interface Explorer : _Explorer, ExplorerEvents_10_Event { }

    public interface _Explorer
    {
        Application Application { get; }
        Selection Selection { get; }
        MAPIFolder CurrentFolder { get; set; }
        object ActiveInlineResponse { get; }
        string Caption { get; }
        Microsoft.Office.Core.CommandBars CommandBars { get; }
        NavigationPane NavigationPane { get; }
        bool IsPaneVisible(OlPane Pane);
        void AddToSelection(object Item);
        void ClearSelection();
        void Activate();
        void Close();
    }

    public interface ExplorerEvents_10_Event
    {
        event ExplorerEvents_10_ActivateEventHandler Activate;
        event ExplorerEvents_10_DeactivateEventHandler Deactivate;
        event ExplorerEvents_10_CloseEventHandler Close;
        event ExplorerEvents_10_FolderSwitchEventHandler FolderSwitch;
        event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;
        event ExplorerEvents_10_ViewSwitchEventHandler ViewSwitch;
        event ExplorerEvents_10_BeforeItemPasteEventHandler BeforeItemPaste;
        event ExplorerEvents_10_InlineResponseEventHandler InlineResponse;
        event ExplorerEvents_10_InlineResponseCloseEventHandler InlineResponseClose;
    }

    public partial class ExplorerClass : Explorer
    {
        private readonly ApplicationClass _app;
        private MAPIFolder _folder;

        internal ExplorerClass(ApplicationClass app, MAPIFolder folder) { _app = app; _folder = folder; }

        public Application Application => _app;
        public Selection Selection { get; } = new Selection();
        public object ActiveInlineResponse => null;
        public string Caption => _folder?.Name ?? "";
        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBars();
        public bool IsPaneVisible(OlPane Pane) => Pane == OlPane.olPreview;
        public NavigationPane NavigationPane => new NavigationPane(_app);

        public MAPIFolder CurrentFolder
        {
            get => _folder;
            set
            {
                _folder = value;
                Selection.Items.Clear();
                _folderSwitch?.Invoke();
            }
        }

        /// <summary>Selects an item in the explorer, as the user's click does.</summary>
        public void AddToSelection(object Item)
        {
            Selection.Items.Add(Item);
            _selectionChange?.Invoke();
        }

        public void ClearSelection()
        {
            Selection.Items.Clear();
            _selectionChange?.Invoke();
        }

        public void Activate() => _activate?.Invoke();

        public void Close()
        {
            _close?.Invoke();
            _app.Explorers.Items.Remove(this);
        }

        private ExplorerEvents_10_ActivateEventHandler _activate;
        private ExplorerEvents_10_CloseEventHandler _close;
        private ExplorerEvents_10_FolderSwitchEventHandler _folderSwitch;
        private ExplorerEvents_10_SelectionChangeEventHandler _selectionChange;

        event ExplorerEvents_10_ActivateEventHandler ExplorerEvents_10_Event.Activate { add => _activate += value; remove => _activate -= value; }
        event ExplorerEvents_10_CloseEventHandler ExplorerEvents_10_Event.Close { add => _close += value; remove => _close -= value; }
        event ExplorerEvents_10_FolderSwitchEventHandler ExplorerEvents_10_Event.FolderSwitch { add => _folderSwitch += value; remove => _folderSwitch -= value; }
        event ExplorerEvents_10_SelectionChangeEventHandler ExplorerEvents_10_Event.SelectionChange { add => _selectionChange += value; remove => _selectionChange -= value; }
        public event ExplorerEvents_10_DeactivateEventHandler Deactivate;
        public event ExplorerEvents_10_ViewSwitchEventHandler ViewSwitch;
        public event ExplorerEvents_10_BeforeItemPasteEventHandler BeforeItemPaste;
        public event ExplorerEvents_10_InlineResponseEventHandler InlineResponse;
        public event ExplorerEvents_10_InlineResponseCloseEventHandler InlineResponseClose;
    }

    public partial class Explorers : IEnumerable
    {
        private readonly ApplicationClass _app;
        internal readonly List<Explorer> Items = new List<Explorer>();

        internal Explorers(ApplicationClass app) { _app = app; }

        public int Count => Items.Count;
        public Explorer this[object Index] => Items[Convert.ToInt32(Index) - 1];

        public event ExplorersEvents_NewExplorerEventHandler NewExplorer;

        /// <summary>Opens an explorer on the folder, as Outlook does for its main window.</summary>
        public Explorer Add(object Folder, object DisplayMode = null)
        {
            var explorer = new ExplorerClass(_app, (MAPIFolder)Folder);
            Items.Add(explorer);
            NewExplorer?.Invoke(explorer);
            return explorer;
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }
}
