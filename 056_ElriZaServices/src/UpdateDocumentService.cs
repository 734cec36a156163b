/*
 * Pushes document info to the custom XML service, resolved from the service locator on each call,
 * and passes null and false as the other two arguments.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;

namespace ElriZa.Services
{
    public class UpdateDocumentService : IUpdateDocumentService
    {
        public void UpdateDocument(TalveRexumentInfo talveRexumentInfo)
        {
            var _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            _customXmlService.UpdateFields(talveRexumentInfo, null, false);
        }
    }
}
