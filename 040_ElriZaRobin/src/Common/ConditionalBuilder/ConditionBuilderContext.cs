/*
 * Mutable holder for the current document and calculation that the condition-builder view models
 * read from.
 */
using ElriZa.Content.Models;
using Prism.Mvvm;
using ElriZa.Services;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    public class ConditionBuilderContext : IConditionBuilderContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public LeapFunction CurrentCalculation { get; set; }
    }
}
