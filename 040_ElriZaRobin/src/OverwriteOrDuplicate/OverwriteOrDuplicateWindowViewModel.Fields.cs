using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class OverwriteOrDuplicateWindowViewModel
    {
        private ICustomXmlService _customXmlService;
    }
}
