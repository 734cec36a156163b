namespace ElriZa.Robin.Questions
{
    using System.Drawing;
    using Prism.Events;

    /// <summary>
    /// Context for AddEditQuestion.
    /// </summary>
    public interface IContext
    {
        bool ContentDevelopmentEnabled { get; set; }

        Icon WindowIcon { get; set; }

        IEventAggregator EventAggregator { get; set; }
    }
}
