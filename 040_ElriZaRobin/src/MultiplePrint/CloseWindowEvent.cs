using ElriZa.Robin.Model;
using Prism.Events;

namespace ElriZa.Robin.MultiplePrint
{
    /// <summary>
    /// Close window event - Multiple Print
    /// </summary>
    /// <seealso cref="Prism.Events.PubSubEvent{System.Boolean}" />
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
