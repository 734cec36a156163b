/*
 * Prism event type whose subscribers receive an object payload.
 */
using Prism.Events;

namespace ElriZa.Robin.InputParameter
{
    public class ShowHiddenSettingUpdatedEvent : PubSubEvent<object>
    { }
}
