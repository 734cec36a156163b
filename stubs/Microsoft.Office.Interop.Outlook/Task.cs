// Stand-in for Outlook's TaskItem (Microsoft.Office.Interop.Outlook): an interface with its coclass as in Outlook,
// since Close and Send are both methods and events; the events are raised when the matching call is made.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ItemEvents_10_OpenEventHandler(ref bool Cancel);
    public delegate void ItemEvents_10_CloseEventHandler(ref bool Cancel);
    public delegate void ItemEvents_10_SendEventHandler(ref bool Cancel);
    public delegate void ItemEvents_10_WriteEventHandler(ref bool Cancel);
    public delegate void ItemEvents_10_PropertyChangeEventHandler(string Name);
    public delegate void ItemEvents_10_CustomPropertyChangeEventHandler(string Name);
    public delegate void ItemEvents_10_BeforeDeleteEventHandler(object Item, ref bool Cancel);

    [ComImport, Guid("00063035-0000-0000-C000-000000000046"), CoClass(typeof(TaskItemClass))]
    public interface TaskItem : _TaskItem, ItemEvents_10_Event { }

    public interface _TaskItem
    {
        Application Application { get; }
        NameSpace Session { get; }
        OlObjectClass Class { get; }
        string EntryID { get; }
        object Parent { get; }
        string Subject { get; set; }
        string Body { get; set; }
        string Categories { get; set; }
        OlImportance Importance { get; set; }
        DateTime DueDate { get; set; }
        DateTime StartDate { get; set; }
        DateTime DateCompleted { get; set; }
        bool Complete { get; set; }
        int PercentComplete { get; set; }
        OlTaskStatus Status { get; set; }
        string Owner { get; set; }
        string Delegator { get; }
        OlTaskOwnership Ownership { get; }
        OlTaskDelegationState DelegationState { get; }
        string Mileage { get; set; }
        bool ReminderSet { get; set; }
        DateTime ReminderTime { get; set; }
        string SchedulePlusPriority { get; set; }
        OlRemoteStatus MarkForDownload { get; set; }
        int ResponseState { get; set; }
        void MarkComplete();
        DateTime LastModificationTime { get; }
        Attachments Attachments { get; }
        Recipients Recipients { get; }
        UserProperties UserProperties { get; }
        PropertyAccessor PropertyAccessor { get; }
        Inspector GetInspector { get; }
        void Save();
        void Delete();
        void Display(object Modal = null);
        void Close(OlInspectorClose SaveMode);
        void Send();
        object Move(MAPIFolder DestFldr);
    }

    public interface ItemEvents_10_Event
    {
        event ItemEvents_10_OpenEventHandler Open;
        event ItemEvents_10_CloseEventHandler Close;
        event ItemEvents_10_SendEventHandler Send;
        event ItemEvents_10_WriteEventHandler Write;
        event ItemEvents_10_PropertyChangeEventHandler PropertyChange;
        event ItemEvents_10_CustomPropertyChangeEventHandler CustomPropertyChange;
        event ItemEvents_10_BeforeDeleteEventHandler BeforeDelete;
    }

    public partial class TaskItemClass : OutlookItem, TaskItem
    {
        private DateTime _due = new DateTime(4501, 1, 1), _start = new DateTime(4501, 1, 1), _completed = new DateTime(4501, 1, 1);
        private OlTaskStatus _status;
        private int _percent;

        internal TaskItemClass(ApplicationClass app) : base(app) { }

        internal override OlDefaultFolders DefaultFolder => OlDefaultFolders.olFolderTasks;
        public override OlObjectClass Class => OlObjectClass.olTask;
        public DateTime DueDate { get => _due; set => Set(ref _due, value, "DueDate"); }
        public DateTime StartDate { get => _start; set => Set(ref _start, value, "StartDate"); }
        public DateTime DateCompleted { get => _completed; set => Set(ref _completed, value, "DateCompleted"); }
        public OlTaskStatus Status { get => _status; set => Set(ref _status, value, "Status"); }
        public int PercentComplete { get => _percent; set => Set(ref _percent, value, "PercentComplete"); }
        public bool Complete { get => Status == OlTaskStatus.olTaskComplete; set => Status = value ? OlTaskStatus.olTaskComplete : OlTaskStatus.olTaskNotStarted; }
        public string Owner { get; set; }
        public string Delegator { get; internal set; }
        public OlTaskOwnership Ownership { get; internal set; } = OlTaskOwnership.olOwnTask;
        public OlTaskDelegationState DelegationState { get; internal set; }
        public string Mileage { get; set; }
        public bool ReminderSet { get; set; }
        public DateTime ReminderTime { get; set; } = new DateTime(4501, 1, 1);
        public string SchedulePlusPriority { get; set; } = "";
        public OlRemoteStatus MarkForDownload { get; set; }
        public int ResponseState { get; set; }

        /// <summary>Marks the task done today, as Outlook does.</summary>
        public void MarkComplete()
        {
            Status = OlTaskStatus.olTaskComplete;
            PercentComplete = 100;
            DateCompleted = DateTime.Today;
        }

        /// <summary>Assigns the task to its recipients: Send may cancel; the task is then a delegated one.</summary>
        public void Send()
        {
            if (!Raise(_send)) return;
            Ownership = OlTaskOwnership.olDelegatedTask;
            Delegator = App.Session.CurrentUser.Name;
            Save();
        }

        internal override void Changed(string name) => _propertyChange?.Invoke(name);
        internal void CustomChanged(string name) => _customPropertyChange?.Invoke(name);
        internal override bool Writing() => Raise(_write);
        internal override bool Closing() => Raise(_close);
        internal override bool Opening() => Raise(_open);

        internal override bool Deleting()
        {
            bool cancel = false;
            _beforeDelete?.Invoke(this, ref cancel);
            return !cancel;
        }

        /// <summary>Raises a (ref bool Cancel) event; gives false when a handler cancelled.</summary>
        private static bool Raise(Delegate handler)
        {
            if (handler == null) return true;
            var args = new object[] { false };
            handler.DynamicInvoke(args);
            return !(bool)args[0];
        }

        private ItemEvents_10_OpenEventHandler _open;
        private ItemEvents_10_CloseEventHandler _close;
        private ItemEvents_10_WriteEventHandler _write;
        private ItemEvents_10_SendEventHandler _send;
        private ItemEvents_10_PropertyChangeEventHandler _propertyChange;
        private ItemEvents_10_CustomPropertyChangeEventHandler _customPropertyChange;
        private ItemEvents_10_BeforeDeleteEventHandler _beforeDelete;

        event ItemEvents_10_OpenEventHandler ItemEvents_10_Event.Open { add => _open += value; remove => _open -= value; }
        event ItemEvents_10_CloseEventHandler ItemEvents_10_Event.Close { add => _close += value; remove => _close -= value; }
        event ItemEvents_10_SendEventHandler ItemEvents_10_Event.Send { add => _send += value; remove => _send -= value; }
        event ItemEvents_10_WriteEventHandler ItemEvents_10_Event.Write { add => _write += value; remove => _write -= value; }
        event ItemEvents_10_PropertyChangeEventHandler ItemEvents_10_Event.PropertyChange { add => _propertyChange += value; remove => _propertyChange -= value; }
        event ItemEvents_10_CustomPropertyChangeEventHandler ItemEvents_10_Event.CustomPropertyChange { add => _customPropertyChange += value; remove => _customPropertyChange -= value; }
        event ItemEvents_10_BeforeDeleteEventHandler ItemEvents_10_Event.BeforeDelete { add => _beforeDelete += value; remove => _beforeDelete -= value; }
    }
}
