/*
 * Pairs a path expression with the default file id it reads from; ValueService groups path
 * evaluations by that id.
 */
namespace ElriZa.Core.Models
{
    public class PathWithDefaultFileId
    {
        public string JSPath { get; set; }
        public string DefaultFileId { get; set; }

        public PathWithDefaultFileId(string jsPath, string defaultFileId)
        {
            JSPath = jsPath;
            DefaultFileId = defaultFileId;
        }
    }
}
