/*
 * Choices for an overwrite-or-duplicate decision, with explicit values 0, 1 and 2.
 */
namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public enum OverwriteOrDuplicateAction
    {
        Overwrite = 0,
        Duplicate = 1,
        Cancel = 2
    }
}
