/*
 * Supplies the events service, current document, content development flag, window icon and Prism
 * event aggregator that the question dialog works with.
 */
namespace ElriZa.Robin.Questions
{
    using System.Drawing;
    using Prism.Events;
    using ElriZa.Services;
    using ElriZa.LeapEventsService;

    /// <summary>
    /// Context for AddEditQuestion.
    /// </summary>
    public interface IContext
    {
        ILeapEventsService LeapEventsService { get; set; }
        TalveRexumentInfo CurrentDocument { get; set; }
        bool ContentDevelopmentEnabled { get; set; }

        Icon WindowIcon { get; set; }

        /// <summary>
        /// The Prism aggregator passed in with the context, through which events can be published
        /// and subscribed.
        /// </summary>
        IEventAggregator EventAggregator { get; set; }
    }
}
