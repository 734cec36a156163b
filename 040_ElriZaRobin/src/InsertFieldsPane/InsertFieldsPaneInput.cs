/*
 * Input for the insert fields pane, adding an events service, current document, two feature
 * switches and an event aggregator to WindowInputBase.
 */
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using ElriZa.Services;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.InsertFieldsPane
{
    public class InsertFieldsPaneInput : WindowInputBase, IContext
    {
        public ILeapEventsService LeapEventsService { get; set; }
        public TalveRexumentInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }

        public bool AutoTimeActivityEnabled { get; set; }

        public IEventAggregator EventAggregator { get; set; }
    }
}
