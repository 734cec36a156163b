/*
 * Caller-supplied input for the questions control. It implements IContext so AutoMapper can copy
 * its values onto the shared Context singleton.
 */
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using ElriZa.Services;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.Questions
{
    public class QuestionsUserControlInput : WindowInputBase, IContext
    {
        public ILeapEventsService LeapEventsService { get; set; }
        public TalveRexumentInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
        public IEventAggregator EventAggregator { get; set; }
       }
}
