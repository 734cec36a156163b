namespace ElriZa.Robin.ReplaceReferences
{
    /// <summary>
    /// Context for currently executing command and document.
    /// </summary>
    public class Context : IContext
    {
        public string MatterId { get; set; }
        public string WindowTitle { get; set; }
    }
}
