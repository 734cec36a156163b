namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// Context for Multiple Print.
    /// </summary>
    public interface IContext
    {
        string MatterId { get; set; }

        string WindowTitle { get; set; }
    }
}
