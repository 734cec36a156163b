using ElriZa.Services;

namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// Carries the current document; it is mapped onto IContext when the pane is created.
    /// </summary>
    public class ConditionalFieldsPaneInput : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
    }
}
