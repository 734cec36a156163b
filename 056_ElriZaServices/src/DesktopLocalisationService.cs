/*
 * Looks up the localised header text for the matter list's state column and falls back to "STATE".
 * The constructor reads a version number from the desktop version XML and decides once whether to
 * read an XML localisation file (versions up to 2.5) or a JSON file keyed by the configured
 * localisation. GetStateHeaderAlias uses that flag on every call. Read and parse failures are
 * logged and swallowed, and they lead to the fallback.
 */
using System;
using System.Linq;
using System.IO;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class DesktopLocalisationService : IDesktopLocalisationService
    {
        private readonly ILeapPathService _leapPathService;
        private readonly IDnsConfigService _dnsConfigService;
        private readonly ILogger _logger;
        /// <summary>
        /// Set only in the constructor; it stays false, meaning the JSON branch, when the version
        /// cannot be read or parsed.
        /// </summary>
        private readonly bool _useXmlLocalisation;

        public DesktopLocalisationService(
            ILeapPathService leapPathService,
            IDnsConfigService dnsConfigService)
        {
            _logger = LoggerFactory.Create<DesktopLocalisationService>();
            _leapPathService = leapPathService;
            _dnsConfigService = dnsConfigService;

            try
            {
                // A null version makes Split throw, and a version with no dot makes
                // versionArray[1] throw; both land in the catch below. Example: "2.5.1" gives
                // major 2 and minor 5, so XML is used; "2.6" or "3.0" uses JSON.
                var versionArray = GetNordeDorVersion().Split('.');
                var majorVersion = Convert.ToInt32(versionArray[0]);
                var minorVersion = Convert.ToInt32(versionArray[1]);

                _useXmlLocalisation = majorVersion < 2 || 
                                      (majorVersion == 2 && minorVersion <= 5);
            }
            catch (Exception ex)
            {
                _logger.Debug(ex, "Failed to get NordeDor version. Defaulting to JSON localisation methods.");
            }
        }

        public string GetStateHeaderAlias()
        {
            var matterListStateHeaderAlias = string.Empty;

            if (_useXmlLocalisation)
            {
                try
                {
                    XElement rootElement = XMLUtil.LoadXMLFile(_leapPathService.DesktopLocalisationXmlPath);
                    // Takes the first group whose resname is Forms, then its first trans-unit
                    // named MatterListState_Header, then that unit's target text. A missing step
                    // yields an empty string, while a group or trans-unit lacking a resname
                    // attribute throws and is caught.
                    matterListStateHeaderAlias = rootElement?.Descendants("group")
                        ?.Where(g => g.Attribute("resname").Value.Equals("Forms"))
                        ?.FirstOrDefault()
                        ?.Descendants("trans-unit")
                        ?.Where(tu => tu.Attribute("resname").Value.Equals("MatterListState_Header"))
                        ?.FirstOrDefault()
                        ?.Element("target")
                        ?.Value ?? string.Empty;
                }
                catch (Exception ex)
                {
                    _logger.Error(ex, "Failed to read Matter List State Header element of Localisation XML.");
                }
            }
            else
            {
                try
                {
                    var jObject = JObject.Parse(File.ReadAllText(_leapPathService.DesktopLocalisationJsonPath));
                    var localisation = _dnsConfigService.Localisation;

                    // Expects a MatterListState_Header object holding a lang object whose property
                    // names are localisation codes; a missing token leaves the alias null.
                    matterListStateHeaderAlias = jObject
                        ?.SelectToken("MatterListState_Header")
                        ?.SelectToken("lang")
                        ?.Value<string>(localisation);
                }
                catch (Exception ex)
                {
                    _logger.Error(ex, "Failed to read Matter List State Header element of Localisation JSON.");
                }
            }

            // Null, empty or whitespace results, including every failure above, fall back to the
            // literal STATE.
            return string.IsNullOrWhiteSpace(matterListStateHeaderAlias) ? "STATE" : matterListStateHeaderAlias;
        }

        /// <summary>
        /// Returns the text of the Number element under the root of the desktop version XML, or
        /// null if the loaded root is null or has no Number element.
        /// </summary>
        private string GetNordeDorVersion()
        {
            XElement rootElement = XMLUtil.LoadXMLFile(_leapPathService.DesktopVersionXmlPath);
            return rootElement?.Element("Number")?.Value;
        }
    }
}
