using ElriZa.Robin.PrismCommon;
using Prism.Events;

namespace ElriZa.Robin.InsertFieldsPane
{
    /// <summary>
    /// The pane input also implements IContext, so one mapping copies its settings into the shared
    /// context.
    /// </summary>
    public class InsertFieldsPaneInput : WindowInputBase, IContext
    {
        public bool ContentDevelopmentEnabled { get; set; }

        public bool AutoTimeActivityEnabled { get; set; }

        public IEventAggregator EventAggregator { get; set; }
    }
}
