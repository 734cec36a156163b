/*
 * Prism event with a bool payload, published to close a subscribed window.
 */
using Prism.Events;

namespace ElriZa.Robin.Settings
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
