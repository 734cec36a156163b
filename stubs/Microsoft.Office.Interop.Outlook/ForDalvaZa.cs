// Stand-in for Outlook's item and inspector events (Microsoft.Office.Interop.Outlook) that the Outlook add-in (031) hooks
// through ItemEvents_10_Event and InspectorEvents_10_Event, as in Outlook: a mail item or appointment raises Open when
// displayed, Write when saved, Close when closed (then its inspector's Close), Send when sent (not when sent through
// Redemption); the attachments selected in a window; only what 031 handles.
using System.Linq;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void InspectorEvents_10_CloseEventHandler();

    public interface InspectorEvents_10_Event
    {
        event InspectorEvents_10_CloseEventHandler Close;
    }

    public partial class Inspector : InspectorEvents_10_Event
    {
        private InspectorEvents_10_CloseEventHandler _closed;
        event InspectorEvents_10_CloseEventHandler InspectorEvents_10_Event.Close { add => _closed += value; remove => _closed -= value; }
        internal void RaiseClose() => _closed?.Invoke();
    }

    public partial class MailItem : ItemEvents_10_Event
    {
        private readonly ItemEventSource _events = new ItemEventSource();
        private bool _sendRaised;
        private Inspector _inspector;

        /// <summary>Open (raised once its window is announced, as Outlook does); that window is kept: sending closes it.</summary>
        internal override bool Opening()
        {
            if (!_events.Raise(_events.Open)) return false;
            _inspector = App.Inspectors.For(this, false);
            return true;
        }

        internal override bool Closing() => _events.Closing(this);
        internal override void Changed(string name) => _events.PropertyChange?.Invoke(name);

        /// <summary>Sent through MAPI (Redemption) rather than Outlook: no Send event is raised.</summary>
        internal void Submit()
        {
            _sendRaised = true;
            Send();
        }

        /// <summary>A sent mail's first save raises Send (the stand-in's Send is already done; Cancel is not honoured), then
        /// its inspector's Close, as Outlook closes the window of a sent mail.</summary>
        internal override bool Writing()
        {
            if (!Sent || _sendRaised) return _events.Raise(_events.Write);
            _sendRaised = true;
            _events.Raise(_events.Send);
            _inspector?.RaiseClose();
            return true;
        }

        event ItemEvents_10_OpenEventHandler ItemEvents_10_Event.Open { add => _events.Open += value; remove => _events.Open -= value; }
        event ItemEvents_10_CloseEventHandler ItemEvents_10_Event.Close { add => _events.Close += value; remove => _events.Close -= value; }
        event ItemEvents_10_SendEventHandler ItemEvents_10_Event.Send { add => _events.Send += value; remove => _events.Send -= value; }
        event ItemEvents_10_WriteEventHandler ItemEvents_10_Event.Write { add => _events.Write += value; remove => _events.Write -= value; }
        event ItemEvents_10_PropertyChangeEventHandler ItemEvents_10_Event.PropertyChange { add => _events.PropertyChange += value; remove => _events.PropertyChange -= value; }
        event ItemEvents_10_CustomPropertyChangeEventHandler ItemEvents_10_Event.CustomPropertyChange { add { } remove { } }
        event ItemEvents_10_BeforeDeleteEventHandler ItemEvents_10_Event.BeforeDelete { add { } remove { } }
    }

    public partial class AppointmentItem : ItemEvents_10_Event
    {
        private readonly ItemEventSource _events = new ItemEventSource();

        internal override bool Opening() => _events.Raise(_events.Open);
        internal override bool Closing() => _events.Closing(this);
        internal override bool Writing() => _events.Raise(_events.Write);
        internal override void Changed(string name) => _events.PropertyChange?.Invoke(name);

        event ItemEvents_10_OpenEventHandler ItemEvents_10_Event.Open { add => _events.Open += value; remove => _events.Open -= value; }
        event ItemEvents_10_CloseEventHandler ItemEvents_10_Event.Close { add => _events.Close += value; remove => _events.Close -= value; }
        event ItemEvents_10_SendEventHandler ItemEvents_10_Event.Send { add => _events.Send += value; remove => _events.Send -= value; }
        event ItemEvents_10_WriteEventHandler ItemEvents_10_Event.Write { add => _events.Write += value; remove => _events.Write -= value; }
        event ItemEvents_10_PropertyChangeEventHandler ItemEvents_10_Event.PropertyChange { add => _events.PropertyChange += value; remove => _events.PropertyChange -= value; }
        event ItemEvents_10_CustomPropertyChangeEventHandler ItemEvents_10_Event.CustomPropertyChange { add { } remove { } }
        event ItemEvents_10_BeforeDeleteEventHandler ItemEvents_10_Event.BeforeDelete { add { } remove { } }
    }

    /// <summary>The attachments the user has selected: in the stand-in, all those of the selected (explorer) or open (inspector) item.</summary>
    public partial class ExplorerClass
    {
        public AttachmentSelection AttachmentSelection =>
            new AttachmentSelection(Selection.Items.OfType<OutlookItem>().Take(1).SelectMany(i => i.Attachments.List));
    }

    public partial class Inspector
    {
        public AttachmentSelection AttachmentSelection => new AttachmentSelection(Item.Attachments.List);
    }

    public partial class AttachmentSelection
    {
        /// <summary>The item the selected attachments belong to.</summary>
        public object Parent => _items.FirstOrDefault()?.Parent;
    }

    /// <summary>The handlers of one item's events.</summary>
    internal sealed class ItemEventSource
    {
        public ItemEvents_10_OpenEventHandler Open;
        public ItemEvents_10_CloseEventHandler Close;
        public ItemEvents_10_SendEventHandler Send;
        public ItemEvents_10_WriteEventHandler Write;
        public ItemEvents_10_PropertyChangeEventHandler PropertyChange;

        /// <summary>Raises a (ref bool Cancel) event; gives false when a handler cancelled.</summary>
        public bool Raise(System.Delegate handler)
        {
            if (handler == null) return true;
            var args = new object[] { false };
            handler.DynamicInvoke(args);
            return !(bool)args[0];
        }

        /// <summary>The item's Close, then (unless cancelled) its open inspector's Close.</summary>
        public bool Closing(OutlookItem item)
        {
            if (!Raise(Close)) return false;
            item.App.Inspectors.Items.FirstOrDefault(i => i.CurrentItem == item)?.RaiseClose();
            return true;
        }
    }
}
