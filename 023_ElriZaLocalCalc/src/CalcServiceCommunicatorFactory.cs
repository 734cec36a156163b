/*
 * Picks one registered communicator by service type and, optionally, by CalcServiceName.
 */
using ElriZa.LocalCalc.Contracts;
using ElriZa.LocalCalc.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.LocalCalc
{
    public class CalcServiceCommunicatorFactory
    {
        private readonly IEnumerable<ICalcServiceCommunicator> _services;

        public CalcServiceCommunicatorFactory(IEnumerable<ICalcServiceCommunicator> services)
        {
            _services = services;
        }

        public ICalcServiceCommunicator Resolve(ServiceType serviceType, string pipeName = "")
        {
            // An empty pipeName matches any name. The first match in enumeration order wins, and
            // null is returned when nothing matches.
            return _services.FirstOrDefault(up => up.ServiceType.Equals(serviceType) && (pipeName == string.Empty || up.CalcServiceName == pipeName));
        }
    }
}
