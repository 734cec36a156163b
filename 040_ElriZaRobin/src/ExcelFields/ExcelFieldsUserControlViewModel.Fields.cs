using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.ExcelFields
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class ExcelFieldsUserControlViewModel
    {
        private IAlbeRelContentControlService _albeRelCCService;
        private ILeapTableFieldContentControlService _leapTableFieldCCService;
    }
}
