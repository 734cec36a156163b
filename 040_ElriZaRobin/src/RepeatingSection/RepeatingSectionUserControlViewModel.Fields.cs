using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.RepeatingSection
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class RepeatingSectionUserControlViewModel
    {
        private IDocumentDataServicesFactory _documentDataServicesFactory;
        private ICustomXmlService _customXmlService;
        private IIfFieldUpdateService _ifFieldUpdateService;
        private ILeapTableFieldContentControlService _leapTableFieldContentControlService;
    }
}
