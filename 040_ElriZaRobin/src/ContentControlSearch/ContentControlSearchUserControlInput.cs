using ElriZa.Services;

namespace ElriZa.Robin.ContentControlSearch
{
    /// <summary>
    /// The document to search; it is mapped onto IContext.
    /// </summary>
    public class ContentControlSearchUserControlInput
    {
        public ContentControlSearchUserControlInput()
        {
        }

        public TalveRexumentInfo CurrentDocument { get; set; }
    }
}
