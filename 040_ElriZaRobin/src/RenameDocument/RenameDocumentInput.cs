/*
 * Input given to the rename window; AutoMapper copies its matching properties into Context.
 */
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.RenameDocument
{
    public class RenameDocumentInput : WindowInputBase, IContext
    {
        public string DocumentName { get; set; }

        public string Description { get; set; }
    }
}
