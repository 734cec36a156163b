/*
 * Carries two strings, HTMLString and Text, that are returned together as one result.
 */
namespace ElriZa.Services.Models
{
    public class GetHTMLResult
    {
        public string HTMLString { get; set; } = null!;
        public string Text { get; set; } = null!;
    }
}
