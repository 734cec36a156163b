namespace ElriZa.Robin.ReplaceReferences
{
    /// <summary>
    /// Context for Replace References.
    /// </summary>
    public interface IContext
    {
        string MatterId { get; set; }

        string WindowTitle { get; set; }
    }
}
