using Prism.Events;

namespace ElriZa.Robin.Calculations
{
    /// <summary>
    /// Carries what the module needs into the shared IContext through AutoMapper.
    /// </summary>
    public class CalculationsUserControlInput : IContext
    {
        public int NextCalculationIndex { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public IEventAggregator EventAggregator { get; set; }
    }
}
