/*
 * Prism pub/sub event with no payload, named for refreshing calculations.
 */
using Prism.Events;

namespace ElriZa.Robin.Calculations
{
    public class RefreshCalculationsEvent : PubSubEvent { }
}
