/*
 * Prism event whose bool payload becomes the dialog result on close.
 */
using Prism.Events;

namespace ElriZa.Robin.TableFieldProperties
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
