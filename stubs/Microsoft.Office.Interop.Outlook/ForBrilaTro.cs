// Stand-in for Outlook (Microsoft.Office.Interop.Outlook), the members the automation core (007) calls beyond the
// others here: a mail item's BeforeAttachmentRead event (the stand-in opens no attachments, so never raises it);
// an address entry's type and id (the stand-in's entries are SMTP entries, never Exchange users); an account's
// delivery store (the one mailbox).
namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ItemEvents_10_BeforeAttachmentReadEventHandler(Attachment Attachment, ref bool Cancel);

    public partial class MailItem
    {
        public event ItemEvents_10_BeforeAttachmentReadEventHandler BeforeAttachmentRead;
    }

    public partial class AddressEntry
    {
        public string Type => "SMTP";
        public string ID => Address;

        /// <summary>Nothing, as in Outlook for an entry that is not an Exchange user.</summary>
        public ExchangeUser GetExchangeUser() => null;
    }

    public class ExchangeUser
    {
        public string PrimarySmtpAddress { get; set; }
    }

    public partial class Account
    {
        public Store DeliveryStore => new Store("Mailbox");
    }
}
