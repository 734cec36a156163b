using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.TemplateData.Services
{
    /// <summary>
    /// The services and document this service works with, resolved from the service locator.
    /// </summary>
    public partial class TemplateDataFieldService
    {
        private TalveRexumentInfo _talveRexumentInfo;
        private IAlbeRelContentControlService _albeRelContentControlService;
        private ILeapTableFieldContentControlService _leapTableFieldContentControlService;
        private IIfFieldUpdateService _ifFieldUpdateService;
    }
}
