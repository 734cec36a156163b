namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// Carries nothing; it is mapped onto IContext when the pane is created.
    /// </summary>
    public class ConditionalFieldsPaneInput : IContext
    {

    }
}
