using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.Common.Mapping
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class MappingViewModel
    {
        private IDocumentDataServicesFactory _documentDataServicesFactory;
    }
}
