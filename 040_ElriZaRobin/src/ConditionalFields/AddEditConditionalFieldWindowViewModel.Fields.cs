using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Content.Interop;

namespace ElriZa.Robin.ConditionalFields
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class AddEditConditionalFieldWindowViewModel
    {
        private IConditionalFieldContentControlService _contentControlService;
    }
}
