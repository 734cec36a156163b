/*
 * Dialog result: the chosen action and the Id it applies to.
 */
namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public class OverwriteOrDuplicateOutput
    {
        public OverwriteOrDuplicateAction Action { get; set; }

        public string Id { get; set; }
    }
}
