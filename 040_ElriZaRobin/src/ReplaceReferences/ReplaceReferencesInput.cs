/*
 * Input handed to the replace-references window, also usable as its context.
 */
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.ReplaceReferences
{
    public class ReplaceReferencesInput : WindowInputBase, IContext
    {
        public string MatterId { get; set; }
    }
}
