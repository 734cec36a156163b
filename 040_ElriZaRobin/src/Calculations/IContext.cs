/*
 * Shared state for calculations: the events service, the document, the next calculation index, the
 * content-development flag and an event aggregator passed in.
 */
using Prism.Events;
using ElriZa.Services;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.Calculations
{
    public interface IContext
    {
        ILeapEventsService LeapEventsService { get; set; }
        TalveRexumentInfo CurrentDocument { get; set; }
        int NextCalculationIndex { get; set; }
        bool ContentDevelopmentEnabled { get; set; }
        IEventAggregator EventAggregator { get; set; }
    }
}
