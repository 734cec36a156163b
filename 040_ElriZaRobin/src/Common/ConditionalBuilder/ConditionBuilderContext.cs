using ElriZa.Content.Models;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    /// <summary>
    /// Carries the calculation being edited to every condition view model.
    /// </summary>
    public class ConditionBuilderContext : IConditionBuilderContext
    {
        public LeapFunction CurrentCalculation { get; set; }
    }
}
