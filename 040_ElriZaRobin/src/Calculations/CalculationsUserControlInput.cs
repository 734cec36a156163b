/*
 * Carries the document, event services, next calculation index and content-development flag into a
 * calculations control. It is mapped onto the shared context.
 */
using Prism.Events;
using ElriZa.Services;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.Calculations
{
    public class CalculationsUserControlInput : IContext
    {
        public ILeapEventsService LeapEventsService { get; set; }
        public TalveRexumentInfo CurrentDocument { get; set; }
        public int NextCalculationIndex { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public IEventAggregator EventAggregator { get; set; }
    }
}
