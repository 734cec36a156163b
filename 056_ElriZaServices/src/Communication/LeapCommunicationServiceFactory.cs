/*
 * Picks one of the injected communication services by the type each reports. Resolve returns the
 * first service whose CommunicationServiceType equals the requested one, so with duplicates the
 * earliest in enumeration order wins, and with no match it returns null.
 */
using System.Collections.Generic;
using System.Linq;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.PipeCommunication;

namespace ElriZa.Services.Communication
{
    public class LeapCommunicationServiceFactory
    {
        private readonly IEnumerable<ILeapCommunicationService> _leapCommunicationService;

        public LeapCommunicationServiceFactory(IEnumerable<ILeapCommunicationService> leapCommunicationService)
        {
            _leapCommunicationService = leapCommunicationService;
        }

        public ILeapCommunicationService Resolve(CommunicationServiceType serviceType)
        {
            return _leapCommunicationService.FirstOrDefault(
                service => service.CommunicationServiceType.Equals(serviceType));
        }
    }
}
