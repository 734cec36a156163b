using ElriZa.Robin.Common.Localisation;
using ElriZa.Content.Models;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public interface IConditionBuilderContext
    {
        LeapFunction CurrentCalculation { get; set; }
    }
}
