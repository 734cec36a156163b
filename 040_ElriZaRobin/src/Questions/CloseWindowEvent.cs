/*
 * Prism pub/sub event that carries a bool payload.
 */
using Prism.Events;

namespace ElriZa.Robin.Questions
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
