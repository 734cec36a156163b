// Stand-in for Outlook's items (Microsoft.Office.Interop.Outlook): mail items, appointments and tasks held in memory
// with their recipients, attachments and properties; saving files them in a folder, sending moves mail to Sent Items,
// delivery puts a mail from someone else in a folder as received.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>What every Outlook item has.</summary>
    public abstract partial class OutlookItem
    {
        internal readonly ApplicationClass App;
        internal MAPIFolder Home;
        private string _subject = "", _body = "";

        internal OutlookItem(ApplicationClass app)
        {
            App = app;
            CreationTime = LastModificationTime = DateTime.Now;
            Attachments = new Attachments(this);
            Recipients = new Recipients(this);
        }

        internal abstract OlDefaultFolders DefaultFolder { get; }

        public Application Application => App;
        public NameSpace Session => App.Session;
        public abstract OlObjectClass Class { get; }
        public string MessageClass { get; set; }
        public string EntryID { get; private set; }
        /// <summary>The folder the item is in; an unsaved one's is the folder it will be saved to.</summary>
        public object Parent => Home ?? App.Session.GetDefaultFolder(DefaultFolder);
        public DateTime CreationTime { get; }
        public DateTime LastModificationTime { get; private set; }
        public bool Saved { get; private set; } = true;
        public string Subject { get => _subject; set => Set(ref _subject, value, "Subject"); }
        public string Body { get => _body; set => Set(ref _body, value, "Body"); }
        public string Categories { get; set; }
        public OlImportance Importance { get; set; } = OlImportance.olImportanceNormal;
        public bool UnRead { get; set; }
        public Attachments Attachments { get; }
        public Recipients Recipients { get; }
        public UserProperties UserProperties => _userProperties ?? (_userProperties = new UserProperties(this));
        private UserProperties _userProperties;
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessor();

        internal void Set<T>(ref T field, T value, string name)
        {
            if (Equals(field, value)) return;
            field = value;
            Saved = false;
            Changed(name);
        }

        internal virtual void Changed(string name) { }
        internal virtual bool Writing() => true;
        internal virtual bool Closing() => true;
        internal virtual bool Opening() => true;
        internal virtual bool Deleting() => true;
        /// <summary>What SaveAs writes beyond the subject, body, recipients and attachments (a contact's fields).</summary>
        internal virtual IEnumerable<XElement> Fields() => Enumerable.Empty<XElement>();

        private bool _writing;

        /// <summary>Raises Write (a save from inside the item's own Write handler raises none, as in Outlook), then files the item.</summary>
        public void Save()
        {
            App.Inspectors.Items.FirstOrDefault(i => i.Item == this)?.TakeBody();
            if (!_writing)
            {
                _writing = true;
                try { if (!Writing()) return; }
                finally { _writing = false; }
            }
            if (EntryID == null) EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant() + Guid.NewGuid().ToString("N").ToUpperInvariant();
            if (Home == null) Home = App.Session.GetDefaultFolder(DefaultFolder);
            LastModificationTime = DateTime.Now;
            Saved = true;
            Home.Items.Put(this);
        }

        public object Move(MAPIFolder DestFldr)
        {
            Home?.Items.Take(this);
            Home = DestFldr;
            Save();
            return this;
        }

        public void Delete()
        {
            if (!Deleting()) return;
            var deleted = App.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems);
            if (Home == deleted || Home == null) { Home?.Items.Take(this); Home = null; }
            else Move(deleted);
        }

        public Inspector GetInspector => App.Inspectors.For(this, false);

        /// <summary>The body as RTF bytes (the stand-in writes plain text in a minimal RTF wrapper).</summary>
        public object RTFBody
        {
            get => System.Text.Encoding.ASCII.GetBytes("{\\rtf1 " + Body.Replace("\\", "\\\\").Replace("{", "\\{").Replace("}", "\\}") + "}");
            set
            {
                var rtf = System.Text.Encoding.ASCII.GetString((byte[])value);
                Body = rtf.StartsWith("{\\rtf1 ") && rtf.EndsWith("}")
                    ? rtf.Substring(7, rtf.Length - 8).Replace("\\}", "}").Replace("\\{", "{").Replace("\\\\", "\\") : rtf;
            }
        }

        /// <summary>As in Outlook, the window is announced (NewInspector) before the item's Open; a cancelled Open closes it.</summary>
        public void Display(object Modal = null)
        {
            App.Inspectors.For(this, true);
            if (!Opening()) App.Inspectors.Closed(this);
        }

        public void Close(OlInspectorClose SaveMode)
        {
            if (!Closing()) return;
            if (SaveMode == OlInspectorClose.olSave) Save();
            App.Inspectors.Closed(this);
        }

        /// <summary>Writes the item in a plain XML form (the stand-in's .msg).</summary>
        public void SaveAs(string Path, object Type = null) =>
            new XDocument(new XElement("item", new XAttribute("class", Class), new XElement("subject", Subject), new XElement("body", Body), Fields(),
                Recipients.List.Select(r => new XElement("recipient", new XAttribute("type", r.Type), r.Address)),
                Attachments.List.Select(a => new XElement("attachment", a.FileName)))).Save(Path);
    }

    public partial class MailItem : OutlookItem
    {
        private string _html;

        internal MailItem(ApplicationClass app) : base(app) { }

        internal override OlDefaultFolders DefaultFolder => OlDefaultFolders.olFolderDrafts;
        public override OlObjectClass Class => OlObjectClass.olMail;
        public OlBodyFormat BodyFormat { get; set; } = OlBodyFormat.olFormatHTML;
        public string HTMLBody { get => _html ?? "<html><body>" + System.Net.WebUtility.HtmlEncode(Body) + "</body></html>"; set => _html = value; }
        public string SenderName { get; set; } = "";
        public string SenderEmailAddress { get; set; } = "";
        public DateTime ReceivedTime { get; set; } = DateTime.Now;
        public DateTime SentOn { get; private set; } = new DateTime(4501, 1, 1);
        public bool Sent { get; private set; }
        public string ConversationID { get; } = Guid.NewGuid().ToString("N");
        public string ConversationIndex { get; } = Guid.NewGuid().ToString("N").ToUpperInvariant();
        public MAPIFolder SaveSentMessageFolder { get; set; }
        public string Mileage { get; set; }
        public string To { get => Recipients.Joined(OlMailRecipientType.olTo); set => Recipients.Replace(OlMailRecipientType.olTo, value); }
        public string CC { get => Recipients.Joined(OlMailRecipientType.olCC); set => Recipients.Replace(OlMailRecipientType.olCC, value); }
        public string BCC { get => Recipients.Joined(OlMailRecipientType.olBCC); set => Recipients.Replace(OlMailRecipientType.olBCC, value); }

        /// <summary>Sends through Outlook: a sent mail is filed in Sent Items (or the folder the code set).</summary>
        public void Send()
        {
            if (Recipients.Count == 0) throw new COMException("Outlook does not recognize one or more names.");
            Sent = true;
            SentOn = DateTime.Now;
            App.Inspectors.Closed(this);
            Move(SaveSentMessageFolder ?? App.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail));
        }

        /// <summary>The host's part, Outlook's delivery (its object model has no such member): the mail arrives in the folder as
        /// Outlook files a mail received, sent by that sender, with its sent and received times (ItemAdd is raised there).</summary>
        public void Deliver(MAPIFolder Folder, string FromName, string FromAddress)
        {
            SenderName = FromName;
            SenderEmailAddress = FromAddress;
            Sent = true;
            SentOn = ReceivedTime = DateTime.Now;
            Move(Folder);
        }

        public MailItem Reply() => Answer(false);
        public MailItem ReplyAll() => Answer(true);

        public MailItem Forward()
        {
            var mail = new MailItem(App) { Subject = "FW: " + Subject, Body = Body };
            foreach (Attachment a in Attachments) mail.Attachments.Copy(a);
            return mail;
        }

        private MailItem Answer(bool all)
        {
            var mail = new MailItem(App) { Subject = "RE: " + Subject, Body = Body };
            mail.Recipients.Add(SenderEmailAddress).Type = (int)OlMailRecipientType.olTo;
            if (all) foreach (var r in Recipients.List) mail.Recipients.Add(r.Address).Type = r.Type;
            return mail;
        }
    }

    public partial class AppointmentItem : OutlookItem
    {
        internal AppointmentItem(ApplicationClass app) : base(app) { }

        internal override OlDefaultFolders DefaultFolder => OlDefaultFolders.olFolderCalendar;
        public override OlObjectClass Class => OlObjectClass.olAppointment;
        public DateTime Start { get; set; } = DateTime.Today.AddHours(9);
        public DateTime End { get; set; } = DateTime.Today.AddHours(9.5);
        public int Duration { get => (int)(End - Start).TotalMinutes; set => End = Start.AddMinutes(value); }
        public string Location { get; set; } = "";
        public bool AllDayEvent { get; set; }
        public bool ReminderSet { get; set; }
        public int ReminderMinutesBeforeStart { get; set; } = 15;
        public OlMeetingStatus MeetingStatus { get; set; }
        public string Organizer => App.Session.CurrentUser.Name;
        public string RequiredAttendees { get => Recipients.Joined(OlMailRecipientType.olTo); set => Recipients.Replace(OlMailRecipientType.olTo, value); }
        public string OptionalAttendees { get => Recipients.Joined(OlMailRecipientType.olCC); set => Recipients.Replace(OlMailRecipientType.olCC, value); }
        public string GlobalAppointmentID { get; } = Guid.NewGuid().ToString("N").ToUpperInvariant();
        public bool IsRecurring { get; set; }
        public string Mileage { get; set; }
        public OlBusyStatus BusyStatus { get; set; } = OlBusyStatus.olBusy;
        public DateTime StartUTC { get => TimeZoneInfo.ConvertTimeToUtc(StartInStartTimeZone, StartTimeZone.Info); set => Start = TimeZoneInfo.ConvertTimeFromUtc(value, TimeZoneInfo.Local); }
        public DateTime EndUTC { get => TimeZoneInfo.ConvertTimeToUtc(EndInEndTimeZone, EndTimeZone.Info); set => End = TimeZoneInfo.ConvertTimeFromUtc(value, TimeZoneInfo.Local); }

        /// <summary>Start and End are local times; these are the same moments in the appointment's own time zones.</summary>
        public DateTime StartInStartTimeZone
        {
            get => TimeZoneInfo.ConvertTime(Start, TimeZoneInfo.Local, StartTimeZone.Info);
            set => Start = TimeZoneInfo.ConvertTime(value, StartTimeZone.Info, TimeZoneInfo.Local);
        }

        public DateTime EndInEndTimeZone
        {
            get => TimeZoneInfo.ConvertTime(End, TimeZoneInfo.Local, EndTimeZone.Info);
            set => End = TimeZoneInfo.ConvertTime(value, EndTimeZone.Info, TimeZoneInfo.Local);
        }

        public TimeZone StartTimeZone { get; set; } = new TimeZone(TimeZoneInfo.Local);
        public TimeZone EndTimeZone { get; set; } = new TimeZone(TimeZoneInfo.Local);

        public AddressEntry GetOrganizer() => App.Session.CurrentUser.AddressEntry;

        /// <summary>Sends the meeting request: the appointment is filed in the calendar.</summary>
        public void Send() => Save();
    }
}
