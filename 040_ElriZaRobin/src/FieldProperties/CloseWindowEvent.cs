/*
 * Publishes a close request; its payload becomes the window's dialog result.
 */
using Prism.Events;

namespace ElriZa.Robin.FieldProperties
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
