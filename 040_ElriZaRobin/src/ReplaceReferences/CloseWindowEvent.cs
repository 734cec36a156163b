/*
 * Prism pub-sub events: one carries a window's dialog result and the other signals that data has
 * loaded.
 */
using Prism.Events;

namespace ElriZa.Robin.ReplaceReferences
{
    public class CloseWindowEvent : PubSubEvent<bool> { }
    public class DataLoadedEvent : PubSubEvent { }
}
