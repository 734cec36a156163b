/*
 * Prism event whose bool payload becomes the delete window's dialog result when it closes.
 */
using Prism.Events;

namespace ElriZa.Robin.DeleteDocument
{
    public class CloseWindowEvent : PubSubEvent<bool> { }
}
