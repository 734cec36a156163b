/*
 * Name and hex color label shown for a content-control category.
 */
namespace ElriZa.Services.ContentControls
{
    public class Tag
    {
        public string TagName { get; set; }
        public string TagColor { get; set; }
    }
}
