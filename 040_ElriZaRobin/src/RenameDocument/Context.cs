/*
 * Shared state for the rename dialog, filled by mapping from the input and read by the view model.
 */
namespace ElriZa.Robin.RenameDocument
{
    public class Context : IContext
    {
        public string DocumentName { get; set; }

        public string Description { get; set; }

        public string WindowTitle { get; set; }
    }
}
