/*
 * Shared state for the condition builder: the document and the calculation being edited.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Content.Models;
using ElriZa.Services;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public interface IConditionBuilderContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        LeapFunction CurrentCalculation { get; set; }
    }
}
