/*
 * Bundles what a save-to-matter call carries: app icon and name, document name, staff id, an email
 * attachment request and the item type.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class SaveToMatterRequest
    {
        public string ApplicationIcon { get; set; }
        public string ApplicationName { get; set; }
        public string DocumentName { get; set; }
        public string StaffId { get; set; }
        public IEmailAttachmentRequest EmailAttachmentRequest { get; set; }
        public LeapItemType Type { get; set; }
    }
}
