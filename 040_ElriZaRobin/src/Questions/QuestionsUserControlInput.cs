using ElriZa.Content.Contexts;
using ElriZa.Robin.PrismCommon;
using Prism.Events;

namespace ElriZa.Robin.Questions
{
    /// <summary>
    /// Carries the caller's settings; mapped onto the panel's context.
    /// </summary>
    public class QuestionsUserControlInput : WindowInputBase, IContext
    {
        public bool ContentDevelopmentEnabled { get; set; }
        public IEventAggregator EventAggregator { get; set; }
       }
}
