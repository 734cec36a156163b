/*
 * Shared state for the overwrite-or-duplicate dialog: the document, the existing item's Type, Name
 * and Id, and the incoming group, ask or function.
 */
using ElriZa.Content.Models;
using ElriZa.Services;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public string Type { get; set; }

        public string Name { get; set; }

        public string Id { get; set; }

        public LeapAsk AskToCopy { get; set; }

        public LeapAskGroup GroupToCopy { get; set; }

        public LeapFunction FunctionToCopy { get; set; }
    }
}
