/*
 * Carries the input for the overwrite-or-duplicate window: the current document, the item's type,
 * name and id, and properties for an ask, ask group or function to copy. The class extends
 * WindowInputBase and implements IContext.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public class OverwriteOrDuplicateInput : WindowInputBase, IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public string Type { get; set; } // ask, Ask Group, Ask Function
        public string Name { get; set; }
        public string Id { get; set; }
        public LeapAsk AskToCopy { get; set; }
        public LeapAskGroup GroupToCopy { get; set; }
        public LeapFunction FunctionToCopy { get; set; }
    }
}
