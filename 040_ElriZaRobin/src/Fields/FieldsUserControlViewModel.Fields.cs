using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;

namespace ElriZa.Robin.Fields
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class FieldsUserControlViewModel
    {
        private IAlbeRelContentControlService _albeRelCCService = ServiceLocator.Resolve<IAlbeRelContentControlService>();
        private ILeapTableFieldContentControlService _leapTableFieldCCService = ServiceLocator.Resolve<ILeapTableFieldContentControlService>();
    }
}
