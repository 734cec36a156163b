using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.Common.FunctionsList
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class FunctionsListUserControlViewModel
    {
        private ICustomXmlService _customXmlService;
    }
}
