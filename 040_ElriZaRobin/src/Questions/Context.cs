/*
 * Shared state for the questions module: the events service, the current document, the
 * content-development flag, the window icon and the event aggregator. It is registered as a
 * container singleton, and its values are copied in from QuestionsUserControlInput by AutoMapper.
 */
using ElriZa.Content;
using ElriZa.Content.Interop;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using Prism.Events;
using System.Drawing;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.Questions
{
    public class Context : IContext
    {
        public ILeapEventsService LeapEventsService { get; set; }
        public TalveRexumentInfo CurrentDocument { get; set; }
        // --------------------------- IContext
        public bool ContentDevelopmentEnabled { get; set; }
        public Icon WindowIcon { get; set; }

        // --------------------------- PRISM
        public IEventAggregator EventAggregator { get; set; }
    }
}
