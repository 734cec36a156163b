namespace ElriZa.Robin.ContentControlSearch
{
    /// <summary>
    /// Carries no values yet; it is mapped onto IContext.
    /// </summary>
    public class ContentControlSearchUserControlInput
    {
        public ContentControlSearchUserControlInput()
        {
        }
    }
}
