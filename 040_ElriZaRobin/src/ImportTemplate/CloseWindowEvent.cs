/*
 * Prism event whose subscribers receive a single bool payload when published.
 */
using Prism.Events;

namespace ElriZa.Robin.ImportTemplate
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
