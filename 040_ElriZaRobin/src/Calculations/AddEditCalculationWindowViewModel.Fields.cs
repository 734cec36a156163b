using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;

namespace ElriZa.Robin.Calculations
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class AddEditCalculationWindowViewModel
    {
        private ICustomXmlService _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
    }
}
