// Stand-in for Redemption's Safe* objects (LEAPRedemption.LEAPSafe*, LEAPMAPIUtils): wrappers that read and write the
// Outlook item they are given (Item) without Outlook's security prompts; only the members the code calls late-bound.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Outlook;

namespace LEAPRedemption
{
    [ProgId("LEAPRedemption.LEAPMAPIUtils")]
    public partial class LEAPMAPIUtils
    {
        public void Cleanup() { }
    }

    /// <summary>The sender of a mail item: an Outlook address entry (its Name and Address), as the code takes it.</summary>
    public partial class LEAPSafeRecipient : AddressEntry
    {
        internal LEAPSafeRecipient(string name, string address) : base(name, address) { }
        public void Cleanup() { }
    }

    /// <summary>The current user of the Outlook session: an Outlook address entry (its Name and Address).</summary>
    [ProgId("LEAPRedemption.LEAPSafeCurrentUser")]
    public partial class LEAPSafeCurrentUser : AddressEntry
    {
        public LEAPSafeCurrentUser() : this(ApplicationClass.Current?.Session.CurrentUser ?? throw new COMException("No Outlook session is open.")) { }
        private LEAPSafeCurrentUser(Recipient user) : base(user.Name, user.Address) { }
        public void Cleanup() { }
    }

    [ProgId("LEAPRedemption.LEAPSafeMailItem")]
    public partial class LEAPSafeMailItem
    {
        private MailItem _item;

        public object Item { get => _item; set => _item = (MailItem)value; }
        public string Subject { get => _item.Subject; set => _item.Subject = value; }
        public string Body { get => _item.Body; set => _item.Body = value; }
        public string HTMLBody { get => _item.HTMLBody; set => _item.HTMLBody = value; }
        public OlBodyFormat BodyFormat { get => _item.BodyFormat; set => _item.BodyFormat = value; }
        public string To => _item.To;
        public string SenderName => _item.SenderName;
        public Recipients Recipients => _item.Recipients;
        public object Parent => _item.Parent;
        public object SendUsingAccount { get; set; }

        /// <summary>The sender; Nothing for a mail not yet sent or received.</summary>
        public LEAPSafeRecipient Sender => string.IsNullOrEmpty(_item.SenderEmailAddress) ? null : new LEAPSafeRecipient(_item.SenderName, _item.SenderEmailAddress);

        public void Save() => _item.Save();
        public void SaveAs(string Path, object Type = null) => _item.SaveAs(Path, Type);
        public void Cleanup() { }
    }

    [ProgId("LEAPRedemption.LEAPSafeAppointmentItem")]
    public partial class LEAPSafeAppointmentItem
    {
        private AppointmentItem _item;

        public object Item { get => _item; set => _item = (AppointmentItem)value; }
        public string EntryID => _item.EntryID;
        public object Parent => _item.Parent;
        public void Cleanup() { }
    }

    /// <summary>An inspector's ribbon: the stand-in's inspectors show no built-in controls.</summary>
    [ProgId("LEAPRedemption.LEAPSafeInspector")]
    public partial class LEAPSafeInspector
    {
        public object Item { get; set; }
        public LEAPSafeRibbon Ribbon => new LEAPSafeRibbon();
    }

    public partial class LEAPSafeRibbon
    {
        public IEnumerable Controls => new List<object>();
    }
}
