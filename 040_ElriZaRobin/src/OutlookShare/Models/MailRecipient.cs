/*
 * Plain recipient data that the module maps from Outlook Recipient objects.
 */
namespace ElriZa.Robin.OutlookShare.Models
{
    public class MailRecipient
    {
        public string Name { get; set; }
        public string Address { get; set; }
        public string EntryId { get; set; }
    }
}
