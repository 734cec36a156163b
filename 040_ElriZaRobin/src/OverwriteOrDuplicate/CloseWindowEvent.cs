/*
 * Declares a Prism PubSubEvent type whose payload is a single bool.
 */
using Prism.Events;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {

    }
}
