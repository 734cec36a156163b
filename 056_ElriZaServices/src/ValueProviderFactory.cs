/*
 * Builds two JSRunner value providers up front, one over the desktop calc engine and one over the
 * designer engine. Resolve hands out the shared instance that matches the requested service type.
 */
using ElriZa.JS;
using ElriZa.JS.Contracts.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;

namespace ElriZa.Services
{
    public class ValueProviderFactory
    {
        private readonly IValueProvider desktopCalcValueService;
        private readonly IValueProvider designCalcValueService;

        public ValueProviderFactory(LocalCalcEngineFactory localCalcEngineFactory)
        {
            // Both runners live as long as the factory, so repeated Resolve calls for one type
            // return the same instance.
            desktopCalcValueService = new JSRunner(localCalcEngineFactory.Resolve(CommunicationServiceType.Desktop));
            designCalcValueService = new JSRunner(localCalcEngineFactory.Resolve(CommunicationServiceType.Designer));
        }

        public IValueProvider Resolve(CommunicationServiceType serviceType)
        {
            return serviceType switch
            {
                CommunicationServiceType.Designer => designCalcValueService,
                CommunicationServiceType.Desktop => desktopCalcValueService,
                _ => desktopCalcValueService
            };
        }
    }
}
