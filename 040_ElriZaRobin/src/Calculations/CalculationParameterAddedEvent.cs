/*
 * Prism pub/sub event that carries a function parameter that was added.
 */
using ElriZa.Content.Models;
using Prism.Events;

namespace ElriZa.Robin.Calculations
{
    public class CalculationParameterAddedEvent : PubSubEvent<LeapFunctionParameter>
    {
    }
}
