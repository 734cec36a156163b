/*
 * Holds a settable window title; it has no other members.
 */
namespace ElriZa.Robin.PrismCommon
{
    public class ContextBase
    {
        // --------------------------- LOCAL
        public string WindowTitle { get; set; }
    }
}
