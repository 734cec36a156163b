/*
 * Context for the overwrite-or-duplicate prompt: the document, the item's type, name and id, and
 * the LeapAsk, LeapAskGroup or LeapFunction being copied.
 */
namespace ElriZa.Robin.OverwriteOrDuplicate
{
    using ElriZa.Content.Models;
    using ElriZa.Services;

    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        string Type { get; set; }

        string Name { get; set; }

        string Id { get; set; }

        LeapAsk AskToCopy { get; set; }

        LeapAskGroup GroupToCopy { get; set; }

        LeapFunction FunctionToCopy { get; set; }
    }
}
