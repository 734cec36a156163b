/*
 * Plain settable property bag implementing IContext, holding the events service, current document,
 * next calculation index, content-development flag and event aggregator.
 */
using Prism.Events;
using ElriZa.Services;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.Calculations
{

	public class Context : IContext
	{
		public ILeapEventsService LeapEventsService { get; set; }
		public TalveRexumentInfo CurrentDocument { get; set; }
		public int NextCalculationIndex { get; set; }
		public bool ContentDevelopmentEnabled { get; set; }
		public IEventAggregator EventAggregator { get; set; }
	}
}
