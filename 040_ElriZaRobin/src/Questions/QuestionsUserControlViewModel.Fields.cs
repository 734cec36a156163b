using ElriZa.Services;
using ElriZa.Services.ContentControls;

namespace ElriZa.Robin.Questions
{
    /// <summary>
    /// The services and document this view model works with, resolved from the service locator.
    /// </summary>
    public partial class QuestionsUserControlViewModel
    {
        private IDocumentDataServicesFactory _documentDataServicesFactory;
        private ICustomXmlService _customXmlService;
    }
}
