/*
 * Prism event whose bool payload is the dialog result that closes the rename window.
 */
using Prism.Events;

namespace ElriZa.Robin.RenameDocument
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
