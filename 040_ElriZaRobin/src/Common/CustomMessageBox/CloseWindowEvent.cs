/*
 * Prism event carrying a message box's result; the window closes when it is published.
 */
using Prism.Events;

namespace ElriZa.Robin.Common.CustomMessageBox
{
    public class CloseWindowEvent : PubSubEvent<CustomMessageBoxOutput>
    {
    }
}
