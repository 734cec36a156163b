using Prism.Events;

namespace ElriZa.Robin.Calculations
{
    /// <summary>
    /// Carries the next calculation index and a shared event aggregator.
    /// </summary>
    public interface IContext
    {
        int NextCalculationIndex { get; set; }
        bool ContentDevelopmentEnabled { get; set; }
        IEventAggregator EventAggregator { get; set; }
    }
}
