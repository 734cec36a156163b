using ElriZa.Services;

namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// The document whose conditional fields the pane lists, shared by the pane's view models and
    /// handed on to the add/edit dialog.
    /// </summary>
    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
    }
}
