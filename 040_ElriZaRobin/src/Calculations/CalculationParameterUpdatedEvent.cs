/*
 * Prism pub/sub event that carries a function parameter that was updated.
 */
using ElriZa.Content.Models;
using Prism.Events;

namespace ElriZa.Robin.Calculations
{
    public class CalculationParameterUpdatedEvent : PubSubEvent<LeapFunctionParameter>
    {
    }
}
