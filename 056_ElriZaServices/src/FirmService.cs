/*
 * Answers firm-type questions by loading the firm XML file from the path the path service gives,
 * on each property read, and taking the first top-level element with the requested name. A missing
 * file or element gives false.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Utils;
using System;
using System.Linq;
using System.Xml.Linq;


namespace ElriZa.Services
{
    public class FirmService : IFirmService
    {
        private readonly ILeapPathService _leapPathService;
        public FirmService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;
        }

        /// <summary>
        /// True only when the ByLawyers text parses as a boolean true, e.g. "True" or "true";
        /// anything else is false.
        /// </summary>
        public bool IsByLawyersFirm 
        { 
            get
            {
                var byLawyersString = GetValueFromFirmXml("ByLawyers");
                return !string.IsNullOrWhiteSpace(byLawyersString) && 
                        bool.TryParse(byLawyersString, out bool isByLawyers) && isByLawyers;
            }
        }

        public bool IsEnterpriseFirm
        {
            get
            {
                // Enterprise means the AccountingIntegration element's Id child text is exactly
                // "1"; any exception while loading or reading gives false.
                try
                {
                    var accountingIntegration = GetXelementFromFirmXml("AccountingIntegration")?.Element("Id")?.Value;
                    return !string.IsNullOrWhiteSpace(accountingIntegration) && accountingIntegration == "1";
                }
                catch (Exception)
                {
                    return false;
                }                                        
            }
        }

        private XElement GetXelementFromFirmXml(string key)
        {
            // Nothing is cached; each call loads the file again and returns null when loading
            // gives nothing or no element matches.
            var firmXml = XMLUtil.LoadXMLFile(_leapPathService.FirmXMLPath);
            if (firmXml == null)
            {
                return null;
            }

            return firmXml.Elements()
                .Where(el => el.Name == key)
                .FirstOrDefault();
        }

        private string GetValueFromFirmXml(string key)
        {
            return GetXelementFromFirmXml(key)?.Value;
        }
    }
}
