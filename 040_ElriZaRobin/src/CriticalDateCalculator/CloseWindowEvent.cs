/*
 * Prism event published with true when the calculator's OK runs and with false on Cancel.
 */
using Prism.Events;
namespace ElriZa.Robin.CriticalDateCalculator
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
