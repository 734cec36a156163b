/*
 * Identifies a content app by its version id and file path; see
 * GetTableContentResponse.ContentApp.
 */
namespace ElriZa.Services.Models
{
    public class ContentAppData
    {
        public string ContentAppVersionID { get; set; }

        public string ContentAppFilePath { get; set; }
    }
}
