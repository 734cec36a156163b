using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.TemplateData
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class TemplateDataUserControlViewModel
    {
        private ICustomXmlService _customXmlService;
        private IWordAppEventProcessor _wordAppEventProcessor;
    }
}
