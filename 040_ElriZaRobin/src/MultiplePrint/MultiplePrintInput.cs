using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// Represents the window input for multiple print.
    /// </summary>
    /// <seealso cref="ElriZa.Robin.PrismCommon.WindowInputBase" />
    public class MultiplePrintInput : WindowInputBase, IContext
    {
        /// <summary>
        /// Renaming this breaks the AutoMapper copy to Context.MatterId, which matches by name.
        /// </summary>
        public string MatterId { get; set; }
    }
}
