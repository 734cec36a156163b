using Prism.Events;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Close window - Outlook share
    /// </summary>
    /// <seealso cref="Prism.Events.PubSubEvent{System.Nullable{System.Boolean}}" />
    public class CloseWindowEvent : PubSubEvent<bool?>
    {
    }

}
