/*
 * One placeholder link's id, file name and extension, with an access type and convert option like
 * those that PostShareMessageV2Async takes.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class ObvolioPlaceholderLink
    {
        public string Id { get; set; }
        public string Filename { get; set; }
        public string FileExtension { get; set; }
        public ObvoLioDocumentAccessType AccessType { get; set; }
        public string ConvertOption { get; set; }
    }
}
