/*
 * Prism event whose bool payload becomes the activity dialog's result: true for OK, false for
 * Cancel.
 */
using Prism.Events;

namespace ElriZa.Robin.ActivityProperties
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
