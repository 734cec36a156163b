/*
 * Returns one engine from the injected collection, chosen by matching its EngineServiceName
 * against the name tied to the requested communication type.
 */
using System.Collections.Generic;
using System.Linq;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.RenraRia.Helpers;
using ValbeLio.Api;

namespace ElriZa.Services
{
    public class LocalCalcEngineFactory
    {
        private readonly IEnumerable<IEngineService> _localCalcEngines;

        public LocalCalcEngineFactory(IEnumerable<IEngineService> localCalcEngines)
        {
            _localCalcEngines = localCalcEngines;
        }
        public IEngineService Resolve(CommunicationServiceType serviceType)
        {
            switch (serviceType)
            {
                case CommunicationServiceType.Auto2Design:
                    // Matched with case-sensitive Equals, so the first engine matching wins and
                    // null comes back when none does.
                    return _localCalcEngines.FirstOrDefault(service => service.EngineServiceName.Equals(PipeNameHelper.BuildFullPipeName("AUTO2DESIGNCALCPROXY")));
                case CommunicationServiceType.Leap2Calc:
                    return _localCalcEngines.FirstOrDefault(service => service.EngineServiceName.Equals("LEAP2CALC"));
                // Any other service type falls back to the same LEAP2CALC engine as Leap2Calc.
                default:
                    return _localCalcEngines.FirstOrDefault(service => service.EngineServiceName.Equals("LEAP2CALC"));
            }
        }
    }
}
