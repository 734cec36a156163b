using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// The services and document this service works with, resolved from the service locator.
    /// </summary>
    public partial class ClauseLibraryService
    {
        private ICustomXmlService _customXmlService;
    }
}
