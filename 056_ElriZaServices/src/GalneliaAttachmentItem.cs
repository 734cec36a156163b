/*
 * Holds an attachment's name and file path as plain settable properties.
 */
namespace ElriZa.Services
{
    public class GalneliaAttachmentItem
    {
        public string Name { get; set; }
        public string FilePath { get; set; }
    }
}
