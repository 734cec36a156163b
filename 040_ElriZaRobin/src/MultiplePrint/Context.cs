namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// Interface to InteractionRequest
    /// record, document, matterid
    /// </summary>
    public class Context : IContext
    {
        /// <summary>
        /// AutoMapper fills this from MultiplePrintInput by matching the name.
        /// </summary>
        public string MatterId { get; set; }

        public string WindowTitle { get; set; }
    }
}
